' Keeps two process-wide lists of documents whose conversion failed, both keyed by DocumentID:
' _docsInError holds those awaiting an automatic retry, and _docsThatCanNotBeProcessedEver holds
' those given up on. One shared lock guards adding, clearing and listing. InErrorIds merges the
' IDs of both lists without duplicates, and Message and DocumentIdInError turn the lists into
' status text.
Imports System.Text

Public Class DicValue
	Public _counter As Integer
	Public _documentId As Integer
	Public _PathAndFile As String
End Class

Public Class ManageDocumentsInError
	''' <summary>
	''' Starting value of every new entry's counter.
	''' </summary>
	Private Const delayHeartBeats As Integer = 5
	Private Shared ReadOnly _Locker As New Object

	Private Shared _docsInError As New Dictionary(Of Integer, DicValue)
	Public Shared _docsThatCanNotBeProcessedEver As New Dictionary(Of Integer, DicValue)
	Public Shared ReadOnly Property InErrorCount As Integer
		Get
			Return _docsInError.Count
		End Get
	End Property
	Public Shared ReadOnly Property InErrorIds As List(Of Integer)
		Get
			SyncLock _Locker
				Return _docsInError.Keys.Union(_docsThatCanNotBeProcessedEver.Keys).ToList
			End SyncLock
		End Get
	End Property
	''' <summary>
	''' Clears only the retry list, and only when iWorkToDo is 0. The never-process list survives
	''' until Reset.
	''' </summary>
	Public Shared Sub Init(iWorkToDo As Integer)
		If iWorkToDo = 0 Then
			SyncLock _Locker
				_docsInError.Clear()
			End SyncLock
		End If

	End Sub
	Public Shared Sub Add(documentId As Integer, PathAndFileName As String)
		' The check inside the lock stops Dictionary.Add from throwing on a duplicate key. A
		' duplicate keeps the first path and counter.
		Dim iDicValue As DicValue

		iDicValue = New DicValue With {
			._documentId = documentId,
			._counter = delayHeartBeats,
			._PathAndFile = PathAndFileName
		}
		SyncLock _Locker
			If Not _docsInError.ContainsKey(documentId) Then _docsInError.Add(documentId, iDicValue)
		End SyncLock
	End Sub
	Public Shared Function DocumentIdInError() As String
		Dim sb As New StringBuilder
		sb.AppendLine("Documents in error and waiting for auto retry.")
		SyncLock _Locker
			For Each v As DicValue In _docsInError.Values
				sb.AppendLine($"[DocumentID]={v._documentId} [Path]={v._PathAndFile}")
			Next
		End SyncLock
		Return sb.ToString
	End Function
	Public Shared Sub Reset()
		SyncLock _Locker
			_docsInError.Clear()
			_docsThatCanNotBeProcessedEver.Clear()
		End SyncLock
	End Sub

	Public Shared Function Message() As String
		Dim sReturnMessage As String = "No documents in error"
		If _docsInError.Count + _docsThatCanNotBeProcessedEver.Count = 0 Then
			sReturnMessage = "No documents in error"
		Else
			sReturnMessage = $"Retry {_docsInError.Count} as waiting for retry and {_docsThatCanNotBeProcessedEver.Count} as not convertible."
		End If
		Return sReturnMessage
	End Function
End Class
