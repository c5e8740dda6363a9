' A background loop takes deleted-mail entries off a queue and reports each message to the web
' service as deleted. Run waits while the internet is unavailable, then dequeues one entry at a
' time, or waits on an event when the queue is empty. ProcessDeletedItem opens the message and
' reads its persisted unique id. When the message has no id, reUploadEmail extracts, processes and
' uploads the mail to get one. A successful report stores the id on the add-in instance.
Imports System.Threading
Imports ZenmeTroAPI
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Extensions
Imports Zenbetra.MAPI

Public Class ReportItemsDaemon

	Public Shared Sub Run(parameter As Object)
		Dim token = New CancellationToken
		Try
			' The parameter must be a CancellationToken; any other value makes the cast throw, and
			' the outer Catch logs the error and ends the daemon.
			token = DirectCast(parameter, CancellationToken)
			Dim i = 1
			While Not token.IsCancellationRequested
				i = 1
				' Each pass waits up to 30 seconds on the connection event. After the 11th wait, i
				' exceeds 10, a full connectivity check runs, i resets to 1 and then becomes 2, so
				' later checks run every 10 waits.
				While InternetConnectionWatcher.IsInternetAvailable <> True Or InternetConnectionWatcher.IsInternetAvailable Is Nothing
					AddinModule.CurrentInstance.ConnectionManualEvent.WaitOne(TimeSpan.FromSeconds(30), True)
					If i > 10 Then
						InternetConnectionWatcher.Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)
						i = 1
					End If
					i += 1
				End While

				Dim deletedItemsMessageContext As DeletedItemsMessageContext = Nothing
				If AddinModule.CurrentInstance.DeletionQueue.TryDequeue(deletedItemsMessageContext) Then
					Try
						' Wait blocks this thread until the report finishes, so entries are
						' handled one at a time; the 50 ms sleep spaces them out.
						ProcessDeletedItem(deletedItemsMessageContext.UserName, deletedItemsMessageContext.EntryID).Wait()

						Thread.Sleep(TimeSpan.FromMilliseconds(50))
					Catch ex As Exception
						My.LogManager.Local.Error(ex, "ReportItemsDaemon")
					End Try
				Else
					' With nothing queued, the thread sleeps until the event is signalled or 30
					' seconds pass, then checks cancellation and connectivity again.
					AddinModule.CurrentInstance.ReportItemsManualEvent.WaitOne(TimeSpan.FromSeconds(30), True)
				End If
			End While
		Catch ex As Exception
			My.LogManager.Local.Error(ex, "ReportItemsDaemon")
		End Try
	End Sub

	''' <summary>
	''' Returns the extracted unique id only if processing produced entries and the upload
	''' succeeded; otherwise it returns an empty string, including when an exception is caught.
	''' </summary>
	Private Shared Function reUploadEmail(rdoMailItem As Redemption.RDOMail) As String
		Dim temp_email_data As temp_email_data = Nothing
		Dim emailList As New List(Of af.emailData)
		Dim badEmails As af.badEmails = Nothing
		Dim uploadStatistics As New af

		Try
			If Not DebuggingFlags.SYNC_NO_EXTRACT_DATA Then
				temp_email_data = Syncing.extract_data(rdoMailItem, True)
			Else
				createLogEntry(LogEntryType.Debug, "SYNC_NO_EXTRACT_DATA", DebuggingFlags.SYNC_NO_EXTRACT_DATA, Nothing, "", "")
			End If

			If Not DebuggingFlags.SYNC_NO_PROCESS_DATA Then
				Call Syncing.process_email_data(temp_email_data, emailList, badEmails, DateTime.MinValue, True)
			Else
				createLogEntry(LogEntryType.Debug, "SYNC_NO_PROCESS_DATA", DebuggingFlags.SYNC_NO_PROCESS_DATA, Nothing, "", "")
			End If

			'Upload all the data:
			If emailList.Count > 0 Then
				createLogEntry(LogEntryType.Debug, "email to upload", emailList.Count, Nothing, "", "")
				If Syncing.uploadEmails(emailList, badEmails, uploadStatistics, "reupload", False) = False Then
					Return String.Empty
				End If
				Return temp_email_data.email_unique_email_id
			Else
				Return String.Empty
			End If

		Catch ex As Exception
			createLogEntry(LogEntryType.Debug, "General error", "", ex, "", "")
			Return String.Empty
		End Try

	End Function

	Private Shared Async Function ProcessDeletedItem(userName As String, entryId As String) As Task
		Dim uniqueEmailId = ""
		Dim rdoMailItem As Redemption.RDOMail = Nothing
		Try
			rdoMailItem = DirectCast(MAPIManager.RdoSession, Redemption.IRDOSession).GetMessageFromID(entryId, AddinModule.PrimaryStoreID)

			Dim persistedEmailData = PersistenceFactory.Instance.GetPersistenceHelper(rdoMailItem).GetPersistedEmailData(rdoMailItem)
			uniqueEmailId = persistedEmailData.UniqueEmailId

			' If the re-upload yields no id, the function exits without reporting the deletion.
			If String.IsNullOrWhiteSpace(uniqueEmailId) Then
				createLogEntry(LogEntryType.Debug, "Deleted item has no email_id, reuploading", "", Nothing, "", "")

				uniqueEmailId = ReportItemsDaemon.reUploadEmail(rdoMailItem)
				If Not String.IsNullOrWhiteSpace(uniqueEmailId) Then
					createLogEntry(LogEntryType.Debug, "Reupload successfull", uniqueEmailId, Nothing, "", "")
				Else
					Exit Function
				End If
			End If

			Dim successfulUpdate = Await AddinModule.ZenbetraWebClient.SubmitUserEmailFeedbackAsync(userName, uniqueEmailId, Zenbetra.API.Model.Scribe.V1.Emails.Feedback.EmailUpdateType.Deleted, AddressOf AddinModule.FeedbackValidator)
			If successfulUpdate.IsSuccessful Then
				createLogEntry(LogEntryType.Debug, "Reported email as deleted", uniqueEmailId, Nothing, "", "")
				' Keeps the id of the deletion reported most recently.
				AddinModule.CurrentInstance._deletedItemTracking = uniqueEmailId
			Else
				createLogEntry(LogEntryType.Warning, "Failed to report email as deleted", uniqueEmailId, Nothing, "", "")
			End If
		Catch ex As Exception
			createLogEntry(LogEntryType.Warning, "General error", "", ex, "", "")
		Finally
			' The COM object is released whether the report succeeded, failed or threw.
			If rdoMailItem IsNot Nothing Then
				rdoMailItem.ReleaseComObject()
			End If
		End Try
	End Function

End Class
