' Declares plain value-type records nested in class af of the ZenmeTroAPI module, with no methods
' of their own. Because they are structures, assigning or passing one ByVal copies its fields, but
' its List and Dictionary fields still refer to the same collections. A change made through a
' copy's collection therefore shows up in the original.
Imports System.Runtime.InteropServices
Imports ElveNix.IO

Partial Public Module ZenmeTroAPI

    Partial Public Class af
        ''' <summary>
        ''' ComVisible(False) keeps this structure out of the assembly's COM-exposed types.
        ''' </summary>
        <ComVisible(False)>
        Public Structure blacklist

            ''' <summary>
            ''' In a default blacklist these lists are Nothing, so a caller must create each one
            ''' before adding to it.
            ''' </summary>
            Public email_subject As List(Of String)
            Public email_sender As List(Of String)
            Public folders As List(Of String)

        End Structure

        ''' <summary>
        ''' Holds only Integer counters, which are all zero by default, so copies never share state.
        ''' </summary>
        Public Structure badEmails
            Public no_r As Integer
            Public no_s As Integer
            Public no_t As Integer
            Public bad_sub As Integer
            Public bad_s As Integer
            Public unsupported_type As Integer
        End Structure

        Public Structure spoof_recipient

            Public sent_count As Integer
            Public received_count As Integer
            Public last_contact As Date

        End Structure

        ''' <summary>
        ''' Has the same three fields as spoof_recipient plus a list, but the two types cannot be
        ''' assigned to each other.
        ''' </summary>
        <ComVisible(False)>
        Public Structure flag_spoof_recipient

            Public sent_count As Integer
            Public received_count As Integer
            Public last_contact As Date
            Public similar_recipients As List(Of String)
        End Structure

        ''' <summary>
        ''' Copying this large structure copies every field on each ByVal pass, while the
        ''' collections it holds stay shared.
        ''' </summary>
        <ComVisible(False)>
        Public Structure checkEmailBus
            Public username As String
            Public token As String
            Public tenant As String
            Public sandpitClient As Boolean
            Public emailType As String
            Public replyTo As String
            Public sendOnBehalfOf As String

            Public sender As sender_check_email
            Public ai_recipients As List(Of newRecipient)
            Public autocomplete As Dictionary(Of String, AutocompleteItem)
            Public recip_count As Integer
            Public rb_recipients As Dictionary(Of String, rb_recipient)
            Public has_DL As Boolean
            Public emailAttachments As List(Of attachment)
            Public emailBody As String
            Public emailSubject As String
            ''' <summary>
            ''' A Single counts whole numbers exactly only up to 16,777,216, so totals above that
            ''' may be rounded.
            ''' </summary>
            Public attachmentTotalSize As Single
            Public attachmentData As attachmentCheck
            Public filters As Dictionary(Of String, API_Regex_filters)
            Public filters_str As String
            Public is_exchange As Boolean
            ''' <summary>
            ''' These three timestamps are separate fields, and nothing here requires them to be in
            ''' order.
            ''' </summary>
            Public click_time As Date
            Public req_time As Date
            Public resp_time As Date
            Public API_SyncrulesDownloadString As String
            Public API_ExchangeUserRules As IEnumerable(Of String)
            Public AIgood As Boolean
            Public RBgood As Boolean
            Public replyRecipients As List(Of String)
            Public replyID As String
            Public machine_name As String
            Public timings As API_internal_timings
            Public proxySettings As IDictionary(Of String, String)
            Public proxyType As Integer
            Public TS_email_Id As String
            Public TS_tracking_ID As String
            Public processedLive As Boolean
            Public entryID As String
            Public storeID As String
            Public method As Integer
            Public replyTsEmailId As String
            Public ExtractedData As List(Of ExtractedDataBase)

        End Structure
    End Class
End Module
