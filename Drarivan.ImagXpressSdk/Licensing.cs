/*
 * Licensing forwards license calls for one caller-supplied workspace handle to WorkerImports
 * functions. The unlock methods check the native Result and, on any non-success value, build a
 * message and pass ErrorHandler the code ErrorInvalidLicense instead of the native code. The
 * edition property converts between the public and internal edition enums.
 */
namespace Drarivan.ImagXpressSdk {
using System;
using System.Security;

public class Licensing
{
	/// <summary>
	/// The handle is stored without any check and is used by every member.
	/// </summary>
	public Licensing(System.IntPtr pWorkId)
	{
		_pWorkspace = pWorkId;
	}

	//licensing methods
	public void UnlockWeb(string unlockString)
	{
		_error = WorkerImports.IX_WrkrUnlockWeb(_pWorkspace, unlockString);
		if (_error != Result.Success)
		{
			_errmsg = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid License: {0}", unlockString);
			ErrorHandler.HandleError(typeof(ImagXpress), Result.ErrorInvalidLicense, _errmsg);
		}
	}

	public void UnlockRuntime(int code1, int code2, int code3, int code4)
	{
		_error = WorkerImports.IX_WrkrUnlockRunTime(_pWorkspace, code1, code2, code3, code4);
		if (_error != Result.Success)
		{
			_errmsg = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid License: {0}, {1}, {2}, {3},", code1, code2, code3, code4);
			ErrorHandler.HandleError(typeof(ImagXpress), Result.ErrorInvalidLicense, _errmsg);
		}
	}

	public EvaluationMode EvaluationMode
	{
		get
		{
			// These are direct pass-throughs to the native workspace, with no caching.
			return WorkerImports.IX_WrkrGetEvalMode(_pWorkspace);
		}
		set
		{
			WorkerImports.IX_WrkrSetEvalMode(_pWorkspace, value);
		}
	}	

	public LicenseStatus LicenseStatus 
	{
		get
		{
			return WorkerImports.IX_GetLicenseType(_pWorkspace);
		}
	}

	public LicenseEditionType LicenseEditionChoice 
	{
		get
		{
			return ConvertFromInternalEdition(WorkerImports.IX_WrkrGetLicenseEdition(_pWorkspace));	
		}

		set
		{	
			WorkerImports.IX_WrkrSetLicenseEdition(_pWorkspace, ConvertToInternalEdition(value));
		}
	}

	/// <summary>
	/// Any internal value other than Standard maps to Professional, and ConvertToInternalEdition
	/// follows the same rule in reverse.
	/// </summary>
	private LicenseEditionType ConvertFromInternalEdition(InternalLicenseEditionType internalEdition)
	{
		if (internalEdition == InternalLicenseEditionType.ImagXpressStandard)
			return LicenseEditionType.ImagXpressStandard;
		else
			return LicenseEditionType.ImagXpressProfessional;
	}

	private InternalLicenseEditionType ConvertToInternalEdition(LicenseEditionType edition)
	{
		if (edition == LicenseEditionType.ImagXpressStandard)
			return InternalLicenseEditionType.ImagXpressStandard;
		else
			return InternalLicenseEditionType.ImagXpressProfessional;
	}


	/// <summary>
	/// Because these fields are static, the latest result and message are shared by all Licensing
	/// instances.
	/// </summary>
	static  Result _error;
	static  string _errmsg;
	IntPtr _pWorkspace = IntPtr.Zero;
}

}
