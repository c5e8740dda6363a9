' Wraps calls to a remote sync API: rule sync-down, last-sync lookup, email updates, sync progress
' and settings retrieval. Each request method fills an input model with the lowercased username,
' token, local time and the `version` captured by the constructor. It then blocks on an
' asynchronous payload call through Task.Run(...).Result and hands back the raw JSON. update_rules
' also merges the server's rule delta into a previously stored snapshot, and the settings class
' supplies defaults for any keys the server omits. A constructor must run before any request so
' that `version` is set.
Imports System.CodeDom
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Imports Zenbetra.API
Imports Zenbetra.API.Model
Imports Zenbetra.API.Model.ApiExternal.GetLastSync
Imports Zenbetra.API.Model.ApiExternal.SyncDownRules
Imports Zenbetra.API.Model.ApiExternal.SyncProgress
Imports Zenbetra.API.Model.Core.V1.UpdateEmail
Imports Zenbetra.API.Model.Core.V1
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Zenbetra.Common
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.ServiceLocator
Imports ElveNix.IO
Imports Zenbetra.Outlook.Common.Settings
Imports Zenbetra.Outlook.DB
Imports FilterLogic = ElveNix.Diagnostics
Imports SettingsModels = Zenbetra.API.Model.Core.V1.SyncedUserCheckin

Partial Public Module ZenmeTroAPI
#Region "cr_api"
	'= API REPLACMENT FOR SOAP  !



	Partial Public Class af

		''' <summary>
		''' Stores the application version in `version`; every request method copies it into its
		''' input model.
		''' </summary>
		Public Sub New()
			version = My.Application.Info.Version.ToString
		End Sub

		''' <summary>
		''' Also publishes the given settings to the shared Module1.Settings, so other code reading
		''' that field sees them from this point on.
		''' </summary>
		Public Sub New(ByVal settings As API_SettingsOutput)
			version = My.Application.Info.Version.ToString
			Module1.Settings = settings
		End Sub

		Public Function update_rules(ByVal versionID As String,
									 ByVal username As String,
									 ByVal token As String,
									 ByVal oldRulesStr As String,
									 ByVal machine_name As String) As String
			Dim rSyncInput As New RuleSyncInput
			Dim rSyncOutput As String
			Dim convertObj As New API_RuleSyncOutputUser
			Dim resultObj As New API_RuleSyncOutputUser
			Dim test As String = String.Empty
			Dim rawResultJson As String = String.Empty
			Dim ruleIndex, updateIndex, idIndex As Integer

			Try
				' An empty string means there is no stored snapshot, so the fixed 2005-01-01
				' timestamp is sent and the merge starts from a fresh object.
				If oldRulesStr <> String.Empty Then
					convertObj = JsonConvert.DeserializeObject(Of API_RuleSyncOutputUser)(oldRulesStr)
					rSyncInput.SnapshotTimestamp = convertObj.snapshot_timestamp
				Else
					rSyncInput.SnapshotTimestamp = DateSerial(2005, 1, 1)
				End If

				' The domain is the text after the first '@'; a username without '@' makes index 1
				' out of range and throws.
				rSyncInput.UserDomain = Split(LCase(username), "@")(1)
				rSyncInput.CrAction = "sync_down_rules"
				rSyncInput.Username = LCase(username)
				rSyncInput.RbUsername = LCase(username)
				rSyncInput.AddinVersion = versionID
				rSyncInput.ApiToken = token
				rSyncInput.LocalTime = Date.Now
				rSyncInput.Version = version
				rSyncInput.MachineName = machine_name

				' Task.Run keeps the awaited call off the caller's synchronization context, and
				' .Result blocks until the response arrives; failures surface wrapped in an
				' AggregateException.
				Dim payload As Response = Task.Run(Function() CRAPISyncDownRules.GetSyncDownRulesPayload(rSyncInput)).Result
				rawResultJson = payload.RawResponse

				If payload.IsSuccessful Then
					resultObj = JsonConvert.DeserializeObject(Of API_RuleSyncOutputUser)(rawResultJson)
					If resultObj.synccode = 0 Then
						' Runs backwards so RemoveAt does not shift indices still to be visited.
						' Stored updates whose rule_id the server no longer lists are dropped. For
						' example, stored ids {1,2,3} against server ids {1,3} lose rule 2.
						For updateIndex = convertObj.rule_updates.Count - 1 To 0 Step -1
							If Not resultObj.rule_ids.Contains(convertObj.rule_updates(updateIndex).rule_id) Then
								convertObj.rule_updates.RemoveAt(updateIndex)
							End If
						Next

						' Applies the same pruning to the id list so it stays in step with
						' rule_updates.
						For idIndex = convertObj.rule_ids.Count - 1 To 0 Step -1
							If Not resultObj.rule_ids.Contains(convertObj.rule_ids(idIndex)) Then
								convertObj.rule_ids.RemoveAt(idIndex)
							End If
						Next

						' Upsert: a known id replaces its stored update in place, and a new id is
						' appended to both lists. If an id is in rule_ids but no update carries
						' it, FindIndex returns -1 and the assignment throws.
						For Each ruleUpdate As API_rules In resultObj.rule_updates
							If convertObj.rule_ids.Contains(ruleUpdate.rule_id) Then
								ruleIndex = convertObj.rule_updates.FindIndex(Function(existing) existing.rule_id = ruleUpdate.rule_id)
								convertObj.rule_updates(ruleIndex) = ruleUpdate
							Else
								convertObj.rule_updates.Add(ruleUpdate)
								convertObj.rule_ids.Add(ruleUpdate.rule_id)
							End If
						Next

						' Copying the server's snapshot_timestamp means the next call, fed this
						' output as oldRulesStr, asks only for changes since this sync.
						convertObj.synccode = resultObj.synccode
						convertObj.snapshot_timestamp = resultObj.snapshot_timestamp
						convertObj.sync_period = resultObj.sync_period
					Else
						' Any nonzero synccode is treated as failure, and the stored snapshot is
						' not returned.
						Throw New Exception("Message: Synccode error: " & CStr(resultObj.synccode))
					End If
				Else
					Throw New Exception("Message: API returned blank.")
				End If

				' The merged snapshot JSON is the value callers should pass back as oldRulesStr on
				' the next call.
				rSyncOutput = JsonConvert.SerializeObject(convertObj)

			Catch ex As System.Net.WebException
				Throw
			Catch ex As Exception
				Throw
			End Try

			Return rSyncOutput
		End Function

		Public Function getLastSync(ByVal versionID As String,
									ByVal username As String,
									ByVal token As String,
									ByVal lastSyncOutput As API_LastSyncDateOutput,
									ByVal getLastSyncTracker As Boolean,
									ByVal machine_name As String,
									Optional ByVal action As String = "get_last_sync",
									Optional ByVal just_opened As Boolean = False) As String
			Dim lsInput As New LastSyncDateInput
			Dim lsOutput As String = String.Empty
			Dim test As String = String.Empty

			Try
				' When the tracker flag is off, no request is made. The supplied lastSyncOutput is
				' serialized instead, so callers get the same JSON shape either way.
				If getLastSyncTracker Then
					' `action` defaults to "get_last_sync" but callers may send another action
					' through the same model.
					lsInput.CrAction = action
					lsInput.AddinVersion = versionID
					lsInput.Username = LCase(username)
					lsInput.UserDomain = Split(LCase(username), "@")(1)
					lsInput.ApiToken = token
					lsInput.LocalTime = Date.Now
					lsInput.Version = version
					lsInput.JustOpened = just_opened
					lsInput.MachineName = machine_name

					Dim payload As Response = Task.Run(Function() CRAPILastSync.GetLastSyncPayload(lsInput)).Result
					lsOutput = payload.RawResponse
				Else
					lsOutput = JsonConvert.SerializeObject(lastSyncOutput)
				End If

			Catch ex As System.Net.WebException
				Throw
			Catch ex As Exception
				Throw
			End Try

			Return lsOutput
		End Function

		Public Function updateEmails(ByVal input As EmailUpload)
			' The cast exposes Version on the upload; an upload that is not a LegacyRequestModel
			' throws InvalidCastException here.
			DirectCast(input, LegacyRequestModel).Version = version
			Dim payload As Response = Task.Run(Function() CRAPIUpdateEmail.UpdateEmailPayload(input)).Result
			Return payload.RawResponse
		End Function

		Public Function sync_progress(ByVal input As SyncProgressInput,
									  ByVal token As String)
			Dim Output As String = String.Empty
			Try
				' Mutates the caller's input object, overwriting any Version, CrAction, token or
				' time it already held.
				input.Version = version
				input.CrAction = "sync_progress"
				input.ApiToken = token
				input.LocalTime = Date.Now

				Dim payload As Response = Task.Run(Function() CRAPISyncProgress.SyncProgressPayload(input)).Result
				Output = payload.RawResponse
			Catch ex As System.Net.WebException
				Throw

			Catch ex As Exception
				Throw
			End Try

			Return Output
		End Function

		Public Function getSettings() As String
			Dim convertObj As New API_SettingsOutput
			Dim result As String = String.Empty

			Try
				Dim input = New SettingsModels.SettingsInput
				' Values come from module-level state (UserName, CR_Token, connection type, cache
				' periods), which must be populated before this call.
				input.UserName = LCase(UserName)
				input.Token = CR_Token
				input.LocalTime = Date.Now
				input.Version = version
				input.ConnectionType = connection_type
				input.DaysCached = account_DaysToKeepOffline
				input.MonthsCached = account_MonthsToKeepOffline
				input.OutlookVersion = outlook_version

				Dim payload As Response = Task.Run(Function() CRAPISettings.SettingsPayload(input)).Result
				Dim json = payload.RawResponse

				' Assigned before logging, so a logging failure cannot change what is returned.
				result = json

				Try
					' Re-serializes the response onto one line for the debug log; unparsable JSON
					' is only logged as an error and the raw text is still returned.
					Dim log = JToken.Parse(json).ToString(Formatting.None, New KeyValuePairConverter)
					createLogEntry(LogEntryType.Debug, "Retrieved Settings for Synced User", log)
				Catch ex As JsonReaderException
					createLogEntry(LogEntryType.Error, "Failed to Parse settings Json for logging", Nothing, ex)
				End Try


			Catch ex As System.Net.WebException
				Throw
			Catch ex As Exception
				Throw
			End Try

			Return result
		End Function



#Region "CompressRaw"

		Public Shared Function isAlphaNumeric(ByVal input As String) As Boolean
			' Moved here as a shared method so can be used else where
			Const search As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789 "

			' InStr looks for the whole input inside `search`, so "a" and "abc" return True but
			' "ac" and "!" return False; an empty input returns True because InStr gives 1 for an
			' empty search string.
			If InStr(search, input) = 0 Then
				isAlphaNumeric = False  ' If it isnt in my search list
			Else
				isAlphaNumeric = True   ' if it is
			End If

		End Function

		Public Function compressStringUpload(ByVal text As String, Optional ByRef timerStr As String = "") As String
			Dim sw As New Stopwatch
			sw.Start()
			Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
			Dim memoryStream As New MemoryStream()
			' leaveOpen True keeps memoryStream usable after the gzip stream is disposed, and
			' disposal is what flushes the final gzip block and footer.
			Using gZipStream As New GZipStream(memoryStream, CompressionMode.Compress, True)
				gZipStream.Write(buffer, 0, buffer.Length)
			End Using

			' Rewinds so the read below starts at the first compressed byte.
			memoryStream.Position = 0

			Dim compressedData = New Byte(CInt(memoryStream.Length) - 1) {}
			memoryStream.Read(compressedData, 0, compressedData.Length)

			' Copies into a second array of equal length, which is then Base64-encoded.
			Dim gZipBuffer = New Byte(compressedData.Length - 1) {}
			Array.Copy(compressedData, 0, gZipBuffer, 0, compressedData.Length)
			sw.Stop()
			createLogEntry(LogEntryType.Timing, String.Format("compressStringUpload: {0}", sw.Elapsed.TotalMilliseconds))
			' Timing is appended to the ByRef string as well as logged, so a caller can collect
			' several stages in one report.
			timerStr = timerStr & " - compressStringUpload: " & sw.Elapsed.TotalMilliseconds & vbCrLf
			sw.Reset()
			Return Convert.ToBase64String(gZipBuffer)
		End Function

		Private Function decompressStringUpload(ByVal compressedText As String, Optional ByRef timerStr As String = "") As String
			Dim decompressedText As String = String.Empty
			' Reverses compressStringUpload: Base64, then gzip, then text. Invalid Base64 throws
			' FormatException, and non-gzip bytes throw during the read.
			Dim gZipBuffer As Byte() = Convert.FromBase64String(compressedText)
			Using memoryStream = New MemoryStream(gZipBuffer)

				Using gZipStream = New GZipStream(memoryStream, CompressionMode.Decompress)

					Using streamReader = New StreamReader(gZipStream)
						decompressedText = streamReader.ReadToEnd()
						Return decompressedText
					End Using
				End Using
			End Using
		End Function

#End Region


		' Proper classes for serialisation and deserialisation of settings 
#Region "SettingsSerialisation"
		<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
		<System.Serializable, JsonObject>
		Partial Public Class API_SettingsOutput

			''' <summary>
			''' These bounds clamp the auto-complete sync interval to the range from 30 minutes to 1
			''' day.
			''' </summary>
			Public Shared ReadOnly MinimalAutoCompleteSynchronizationTimeSpan As TimeSpan = TimeSpan.FromMinutes(30)
			Public Shared ReadOnly MaximumAutoCompleteSynchronizationTimeSpan As TimeSpan = TimeSpan.FromDays(1)

			<JsonPropertyAttribute("addin_check_method")>
			Public CheckMethod As Integer = 2

			<JsonProperty("sqlite_setting"), JsonConverter(GetType(StringEnumConverter))>
			Public DBSetting As SQLiteSetting


			<JsonPropertyAttribute("has_chars_typed")>
			Public IsCharsTypedEnabled As Boolean = False

			<JsonProperty("addin_sync_method")>
			Public Property AddinSyncMethod As String


			<JsonProperty("attachment_options")>
			Public Property AttachmentOptions As ElveNix.IO.AttachmentOptions

			<JsonProperty("autocomp_range")>
			Public Property AutoCompleteRange As Integer

			''' <summary>
			''' The private field carries the JsonProperty, so the server's seconds value is
			''' deserialized straight into it, while the TimeSpan property below is ignored by JSON.
			''' </summary>
			<JsonProperty("addin_auto_complete_synchronization_interval_in_seconds")>
			Private _addinAutoCompleteSynchronizationInterval As Integer

			<JsonIgnore>
			Public Property AutoCompleteSynchronizationInterval As TimeSpan
				Get
					' Example: 600 seconds becomes 10 minutes, which is below the minimum and so
					' becomes 30 minutes; 172800 seconds becomes 2 days and is cut to 1 day. Each
					' clamp logs an error, and a conversion failure falls back to the minimum.
					Dim seconds As Double = Convert.ToDouble(_addinAutoCompleteSynchronizationInterval)
					Dim result As TimeSpan
					Try
						result = TimeSpan.FromSeconds(seconds)
						If result < MinimalAutoCompleteSynchronizationTimeSpan Then
							createLogEntry(LogEntryType.Error, "Received a timespan below the allowed minimum value.  Setting value to minimum:", MinimalAutoCompleteSynchronizationTimeSpan.ToString)
							result = MinimalAutoCompleteSynchronizationTimeSpan
						End If
						If result > MaximumAutoCompleteSynchronizationTimeSpan Then
							createLogEntry(LogEntryType.Error, "Received a timespan above the allowed maximum value.  Setting value to maximum:", MaximumAutoCompleteSynchronizationTimeSpan.ToString)
							result = MaximumAutoCompleteSynchronizationTimeSpan
						End If
					Catch ex As Exception
						result = MinimalAutoCompleteSynchronizationTimeSpan
						createLogEntry(LogEntryType.Error, $"Could not convert backing field to TimeSpan. Using default of {result}.  Original value:", _addinAutoCompleteSynchronizationInterval, ex)
					End Try
					Return result
				End Get
				Set(value As TimeSpan)
					' TotalSeconds is converted implicitly to Integer, so fractional seconds are
					' rounded to whole seconds.
					_addinAutoCompleteSynchronizationInterval = value.TotalSeconds
				End Set
			End Property

			<JsonProperty("blacklists")>
			Public Property BlackLists As blacklist


			<JsonProperty("call_for_logs")>
			Public Property CallForLogs As List(Of String)


			<JsonProperty("check_timeout")>
			Public Property CheckTimeout As Integer


			<JsonProperty("clean_up_interval")>
			Public Property CleanUpInterval As Integer


			<JsonProperty("cpu_long_wait")>
			Public Property CpuLongWait As Integer


			<JsonProperty("cpu_short_wait")>
			Public Property CpuShortWait As Integer


			<JsonProperty("db_max_file_size")>
			Public Property DBMaxFileSize As Integer


			<JsonProperty("do_body_parse")>
			Public Property DoBodyParse As Boolean




			<JsonPropertyAttribute("signature")>
			Public Property EmailSignature As SettingsModels.Signature

			''' <summary>
			''' Json.NET runs this constructor before applying the JSON values, so these values
			''' remain for any key the response omits.
			''' </summary>
			Public Sub New()
				' Goes through the setter, so the backing field starts at 1800 seconds.
				AutoCompleteSynchronizationInterval = MinimalAutoCompleteSynchronizationTimeSpan
				RegexHash = New Dictionary(Of String, API_Regex_filters)
				CallForLogs = New List(Of String)
				CheckMethod = 2
				SendAllAutoComplete = False
				SyncRedirectFolders = False
				HasAddinDebugSyncing = False
				LocLogLevel = 4
				RemLogLevel = 0
				CleanUpInterval = 10000
				StatusPollInterval = 5000
				InternalDomains = New List(Of String)
				ForceEnableAddin = Nothing
				RibbonItemDeleteMethod = Nothing
				StatusPollItemLifetime = EMAIL_STATUS_POLLER_ITEM_LIFETIME_MS
				SkipPollerForUploads = False
				StatusPollerThresholdBaseSize = 1000
				StatusPollerThresholdRatio = 150
				HasAttachmentContentScanning = False
				' Default limits used for attachment processing until the server sends
				' attachment_options.
				Me.AttachmentOptions = New ElveNix.IO.AttachmentOptions With {
					.MaxFileSize = 100000000,
					.MaxSubFiles = 100,
					.MaxSubfileTextSize = 1,
					.Timeout = 5000,
					.CompressionDepth = 1,
					.FolderDepth = 10,
					.EmbeddedDepth = 0
				}
				FirstPollErrorReportThresholdInSec = 30
				UseNewUploadQueuing = False
				MinOfflinePeriod = 5
				DoBodyParse = False
				DBSetting = SQLiteSetting.Off
				DBMaxFileSize = 300
				HasAttachmentContentScanningUI = False
				RightAlignedWarningIcon = String.Empty
				ProgressUIMinimumUptime = 3000
				ProgressUIActivationDelay = 3000
			End Sub
		End Class

#End Region

	End Class

#End Region

End Module
