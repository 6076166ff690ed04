/*
 * InternetOptions flattens the FTP mode, proxy and credentials into an InternetOptionsData value
 * that SDK code reads through Data. FillData refreshes the proxy and credential fields from the
 * stored objects in the constructor, in each setter and in Update.
 */
namespace Drarivan.ImagXpressSdk {
using System;
using System.Drawing.Imaging;
using System.Net;





public class InternetOptions
{
	internal InternetOptionsData _data;

	private NetworkCredential _networkCredentials = new NetworkCredential();

	private WebProxy _proxySettings = new WebProxy();

	public InternetOptions()
	{
		InitializeData();
		FillData();
	}

	/// <summary>
	/// Only ftpMode keeps its value from here, because the FillData call that follows overwrites
	/// the three strings.
	/// </summary>
	private void InitializeData()
	{
		_data.ftpMode = FtpMode.Active;
		_data.proxyServer = string.Empty;
		_data.userName = string.Empty;
		_data.password = string.Empty;
	}

	/// <summary>
	/// Changes made inside the held WebProxy or NetworkCredential reach _data only through this
	/// call or a setter.
	/// </summary>
	internal void Update()
	{
		FillData();
	}

	private void FillData()
	{
		Uri address = (_proxySettings != null) ? _proxySettings.Address : null;
        _data.proxyServer = (address != null) ? address.Authority : string.Empty;

		// A null credential object clears both the user name and the password.
		if (_networkCredentials != null)
		{
			_data.userName = _networkCredentials.UserName;
			_data.password = _networkCredentials.Password;
		}
		else
		{
			_data.userName = string.Empty;
			_data.password = string.Empty;
		}
	}

	internal InternetOptionsData Data
	{
		get
		{
			return _data;
		}
	}

	public FtpMode FtpMode
	{
		get
		{
			return _data.ftpMode;
		}

		set
		{
			_data.ftpMode = value;
		}
	}

	public WebProxy ProxySettings
	{
		get
		{
			return _proxySettings;
		}
		set
		{
			_proxySettings = value;
			FillData();
		}
	}

	public NetworkCredential NetworkCredentials
	{
		get
		{
			return _networkCredentials;
		}

		set
		{
			_networkCredentials = value;

			FillData();
		}
	}
}
}
