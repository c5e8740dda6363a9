' Declares the field-only classes, nested in af, that Newtonsoft.Json maps to and from a remote
' email-checking service's JSON. Rule definitions arrive as API_RuleSyncOutputUser, holding
' API_rules, each with a RuleTriggers set. A check request is sent as API_CheckEmailInput_JSON,
' and the reply is read as API_CheckEmailOutput, with per-response compliance alerts and
' message-box text. JsonProperty attributes map JSON keys that differ from member names,
' JsonIgnore keeps three ComplianceAlert members out of the payload, and most collection fields
' start as empty instances; only contact (equality) and AutocompleteItem (copying) carry logic.
Imports System.Net.Http
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports ElveNix.IO
Imports ElveNix
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common
Imports Zenbetra.Outlook.WPF.Models.PresetJustifications
Imports Zenbetra.Common.Paths

Partial Module ZenmeTroAPI
    Partial Public Class af
        Partial Public Class emailData
            ''' <summary>
            ''' Starts as an empty list, so callers can Add recipients to a new emailData without
            ''' creating the list first; the same holds for the other list and dictionary fields
            ''' here.
            ''' </summary>
            Public recipients As New List(Of contact)
            Public sender As New sender
            Public subject_words As New List(Of String)
            Public attachments As New List(Of attachment)
            ''' <summary>
            ''' Has the same type and name as the field on API_CheckEmailInput_JSON, so one
            ''' dictionary can be assigned across directly.
            ''' </summary>
            Public regex_filters_return As New Dictionary(Of String, List(Of String))
            Public spread As Boolean = False
        End Class
        ''' <summary>
        ''' Implements IEqualityComparer of its own type, so any contact instance can be passed as
        ''' the comparer to Distinct, HashSet or Dictionary to treat recipients by address and type
        ''' rather than by reference.
        ''' </summary>
        Public Class contact
            Implements IEqualityComparer(Of contact)

            Public address As String
            Public name As String
            Public email_name As String
            Public email_domain As String
            Public recipient_type As Integer
            ''' <summary>
            ''' Two Nothing values compare equal, and the same object compares equal; otherwise both
            ''' recipient_type and address must match.
            ''' </summary>
            Public Overloads Function Equals(x As contact, y As contact) As Boolean Implements IEqualityComparer(Of contact).Equals
                If x Is Nothing And y Is Nothing Then Return True
                If ReferenceEquals(x, y) Then Return True
                Return (x.recipient_type.Equals(y.recipient_type) AndAlso String.Equals(x.address, y.address, StringComparison.InvariantCultureIgnoreCase))
            End Function

            Public Overloads Function GetHashCode(obj As contact) As Integer Implements IEqualityComparer(Of contact).GetHashCode
                ' Xors recipient_type's hash with the address hash, substituting the empty
                ' string's hash when address is Nothing so the call does not fail on a missing
                ' address.
                Return (recipient_type.GetHashCode Xor IIf(address IsNot Nothing, address?.GetHashCode, String.Empty.GetHashCode))
            End Function
        End Class
        ''' <summary>
        ''' Repeats contact's fields and adds the from, reply, sender and on-behalf-of addresses; it
        ''' has no comparer, so two instances are equal only by reference.
        ''' </summary>
        Public Class sender
            Public address As String
            Public name As String
            Public email_name As String
            Public email_domain As String
            Public recipient_type As Integer
            Public from_address As String
            Public reply_address As String
            Public sender_address As String
            Public send_on_behalf_of As String
        End Class
        Public Class API_UpdateEmailsOutput
            Public synccode As Integer
            Public user_confidence As Integer
            ''' <summary>
            ''' Newtonsoft reads the JSON key has_ai into EnableSync, so renaming the field does not
            ''' change the wire format, but changing this attribute does.
            ''' </summary>
            <JsonProperty("has_ai")>
            Public EnableSync As Boolean
        End Class
        ''' <summary>
        ''' Holds three string slots, each paired with a Boolean whose name adds the _r suffix, plus
        ''' a scope list that starts empty.
        ''' </summary>
        Public Class API_Regex_filters
            Public s_1 As String
            Public s_1_r As Boolean
            Public s_2 As String
            Public s_2_r As Boolean
            Public s_3 As String
            Public s_3_r As Boolean
            Public scope As New List(Of String)
        End Class

        Public Class API_RuleSyncOutputUser
            Public synccode As Integer
            ''' <summary>
            ''' Newtonsoft parses the JSON date text into a Date here; a value it cannot parse makes
            ''' deserialization of the whole object fail.
            ''' </summary>
            Public snapshot_timestamp As Date
            Public rule_ids As New List(Of Integer)
            Public rule_updates As New List(Of API_rules)
            Public sync_period As Integer
        End Class
        Public Class API_rules
            Public rule_id As Integer
            ''' <summary>
            ''' Created with every trigger object already present, so code can read
            ''' triggers.keywords.activated on a new rule without a Nothing check.
            ''' </summary>
            Public triggers As New RuleTriggers
            Public do_regex_counts As Boolean
            Public is_relevant As Boolean
            Public skip_dl As Boolean
        End Class
        ''' <summary>
        ''' Each member is a small class whose activated Boolean defaults to False, so a trigger is
        ''' off unless the JSON or a caller sets it.
        ''' </summary>
        Public Class RuleTriggers
            Public recipients As New recipientClass
            Public keywords As New keywordData
            Public email_type As New emailType
            Public has_attachment As New hasAttachment
            Public no_attachment As New noAttachment
            Public attachment_extensions As New attachmentExtensions
            Public encrypted_attachments As New encryptedAttachments
            Public dl_present As New dlPresent
            Public num_recipients As New numRecipients
            Public num_attachments As New numAttachments
            ''' <summary>
            ''' Its limit is a Single, unlike the Integer limits of the two count triggers above.
            ''' </summary>
            Public size_attachments As New sizeAttachments
            Public email_missing As New emailMissing
        End Class
        ''' <summary>
        ''' The three search flags choose among To, Cc and Bcc, and emails_to_search lists the
        ''' addresses involved.
        ''' </summary>
        Public Class emailMissing
            Public activated As Boolean
            Public search_to As Boolean
            Public search_cc As Boolean
            Public search_bcc As Boolean
            Public emails_to_search As New List(Of String)
        End Class
        ''' <summary>
        ''' Carries recipients both as a list of recipient entries and as a single
        ''' compressed_recipients string; the two are separate fields, and nothing here keeps them
        ''' in step.
        ''' </summary>
        Public Class recipientClass
            Public activated As Boolean
            Public recipients_type As String
            Public exceptions As Boolean
            Public recipients As New List(Of recipient)
            Public compressed_recipients As String
        End Class
        ''' <summary>
        ''' Each entry groups a list of full addresses with a list of domains.
        ''' </summary>
        Public Class recipient

            Public emails As New List(Of String)
            Public domains As New List(Of String)
        End Class
        ''' <summary>
        ''' The search_ flags select the parts of a message the keyword list applies to, and all
        ''' default to False.
        ''' </summary>
        Public Class keywordData
            Public activated As Boolean
            Public keywords_type As String
            Public keywords As New List(Of String)
            Public search_chain As Boolean
            Public search_composed As Boolean
            Public search_subject As Boolean
            Public search_attachment As Boolean
            Public search_attachment_content As Boolean
            Public search_substring As Boolean

        End Class
        ''' <summary>
        ''' One flag per message kind: new, reply, reply all and forward.
        ''' </summary>
        Public Class emailType
            Public activated As Boolean
            Public new_email As Boolean
            Public reply As Boolean
            Public reply_all As Boolean
            Public forward As Boolean
        End Class
        Public Class hasAttachment
            Public activated As Boolean
        End Class
        Public Class noAttachment
            Public activated As Boolean
        End Class
        Public Class encryptedAttachments
            Public activated As Boolean
        End Class
        Public Class dlPresent
            Public activated As Boolean
        End Class
        Public Class attachmentExtensions
            Public activated As Boolean
            Public extensions As New List(Of String)
        End Class
        Public Class numRecipients
            Public activated As Boolean
            Public limit As Integer
        End Class
        Public Class numAttachments
            Public activated As Boolean
            Public limit As Integer
        End Class
        Public Class sizeAttachments
            Public activated As Boolean
            Public limit As Single
        End Class
        ''' <summary>
        ''' recip_count is a plain Integer set independently of recipients, so it is not
        ''' recalculated when the list changes.
        ''' </summary>
        Public Class API_CheckEmailInput_JSON
            Public device As String
            Public recipients As New List(Of newRecipient)
            Public autocomplete As New Dictionary(Of String, AutocompleteItem)
            Public sender As New sender_check_email
            Public recip_count As Integer
            Public rb_recipients As New List(Of String)
            Public rb_dl_recips As New List(Of String)
            Public reply_to As String
            Public num_attachments As Integer
            Public size_attachments As Single
            Public sandpit_client As Boolean
            Public rules As New List(Of ruleCheck)
            Public email_type As String
            Public attachment_extensions As New List(Of String)
            Public has_attachment As Boolean
            Public attachments As New List(Of ParsedAttachment)
            Public body As ParsedBody
            Public subject As String
            Public subject_words As New List(Of String)
            Public regex_filters_return As New Dictionary(Of String, List(Of String))
            ''' <summary>
            ''' click_time and req_time are separate DateTime fields, so the gap between them can be
            ''' sent alongside the request.
            ''' </summary>
            Public click_time As DateTime
            Public req_time As DateTime
            Public reply_data As New replyData
            Public is_exchange As Boolean
            Public send_on_behalf_of As String
            Public check_email_method As Integer
            Public outlook As New ParsedOutlook
            Public parsed_subject As New ParsedSubject
        End Class
        ''' <summary>
        ''' Every field is an Integer count of milliseconds except filters and filters_total, which
        ''' use Double.
        ''' </summary>
        Public Class API_internal_timings
            'PUT ALL TIMES IN MS

            'send email
            Public addin_total As Integer

            'Foundation timings
            Public get_username As Integer

            Public get_tracking_id As Integer
            Public get_sender_address As Integer
            Public get_sender_name As Integer
            Public get_rules As Integer
            Public expand_dls As Integer
            Public get_recipients As Integer
            Public get_attachments As Integer
            Public get_sub_body As Integer
            Public get_similar As Integer
            Public get_replyTo As Integer
            Public setup_bus As Integer



            'CheckEmail method Timings
            Public check_email_API As Integer

            'Data Object Generation Timings
            Public rb_deserialise As Integer
            Public split_body As Integer
            Public loop_attachments As Integer
            Public check_rules As Integer

            'regex filters timings
            Public filters As Dictionary(Of String, Double)

            ''' <summary>
            ''' filters has no initializer and stays Nothing until a dictionary is assigned, while
            ''' filters_total starts at 0, so adding to filters_total needs no setup.
            ''' </summary>
            Public Property filters_total As Double = 0

            Public serial_compress As Integer
            Public serial_final As Integer
            Public api_post As Integer
            Public api_response As Integer
        End Class

        ''' <summary>
        ''' Holds the reply's recipient addresses and two identifiers as strings.
        ''' </summary>
        Public Class replyData
            Public reply_recipients As New List(Of String)
            Public stored_id As String
            Public reply_email_id As String
        End Class
        Public Class attachmentCheck
            Public attachmentData As New Dictionary(Of String, String) 'Adress, name
        End Class
        ''' <summary>
        ''' Extends the contact fields with a Long weight and a list of similarRecipient candidates
        ''' that starts empty.
        ''' </summary>
        Public Class newRecipient
            Public address As String
            Public name As String
            Public email_name As String
            Public email_domain As String
            Public recipient_type As Integer
            Public weight As Long
            Public similar_addresses As New List(Of similarRecipient)
        End Class

        Public Class rb_recipient
            Public address As String
            ''' <summary>
            ''' One declaration makes all five flags Boolean, each defaulting to False.
            ''' </summary>
            Public is_to, is_cc, is_bcc, in_dl, is_dl As Boolean
        End Class
        ''' <summary>
        ''' Records a candidate address with its weight, the match lengths for address and name, and
        ''' the date it was added.
        ''' </summary>
        Public Class similarRecipient
            Public address As String
            Public name As String
            Public weight As Long
            Public address_match_length As Integer
            Public name_match_length As Integer
            Public date_added As Date
        End Class
        ''' <summary>
        ''' As a Structure it is a value type, so assigning it or reading it from the autocomplete
        ''' dictionary already yields an independent copy.
        ''' </summary>
        Structure AutocompleteItem
            Public address As String
            Public name As String
            Public weight As Long
            Public sim_weight As Long
            Public date_added As Date

            ''' <summary>
            ''' Builds a new item with the same five values; because every field is a String, Long
            ''' or Date, the result matches a plain assignment copy.
            ''' </summary>
            Public Function clone() As AutocompleteItem
                Return New AutocompleteItem With {
                    .address = address,
                    .name = name,
                    .weight = weight,
                    .sim_weight = sim_weight,
                    .date_added = date_added
                }
            End Function
        End Structure

        ''' <summary>
        ''' With no JsonProperty attributes, Newtonsoft writes these short field names as the JSON
        ''' keys.
        ''' </summary>
        Public Class similarRecipient2
            Public ad As String 'address
            Public na As String 'name
            Public en As String 'email_name
            Public ed As String 'email_domain
            Public w As Long 'weight
            Public aml As Integer 'address match length
            Public nml As Integer ' name match length
            Public date_added As Date
        End Class

        ''' <summary>
        ''' regex_match nests two string-keyed levels down to an Integer, for example an outer key
        ''' mapping an inner key to a count of 3.
        ''' </summary>
        Public Class ruleCheck
            Public rule_id As Integer
            Public attachment_extensions_triggered As New List(Of String)
            Public keywords As New List(Of keywordInput)
            Public regex_match As New Dictionary(Of String, Dictionary(Of String, Integer))
            Public emails_missing As New List(Of String)
        End Class

        ''' <summary>
        ''' location is free text, and attachment_names lists the attachment names tied to the
        ''' keyword.
        ''' </summary>
        Public Class keywordInput
            Public keyword As String
            Public location As String
            Public attachment_names As New List(Of String)
        End Class
        ''' <summary>
        ''' size is a Single and bytes holds the raw content; bytes has no initializer, so it is
        ''' Nothing until assigned.
        ''' </summary>
        Public Class attachment
            Public name As String
            Public extension As String
            Public attachment_words As New List(Of String)
            Public size As Single
            Public is_enc As Boolean
            Public id As String
            Public bytes() As Byte
        End Class
        ''' <summary>
        ''' The six leading fields round-trip through JSON, and the three JsonIgnore members exist
        ''' only in memory.
        ''' </summary>
        Public Class ComplianceAlert
            Public forward_to As New List(Of String)
            Public forward_subject As String
            Public email_on_no As Boolean
            Public only_email_on_request As Boolean
            Public initial_message_forward As String
            Public final_message_forward As String
            <JsonIgnore>
            Public UserJustificationText As String
            <JsonIgnore>
            Public UserSelection As String = String.Empty
            <JsonIgnore>
            Public MessageType As String = String.Empty
        End Class

        ''' <summary>
        ''' Marked Serializable as well as JsonObject; every member carries an explicit lower-case
        ''' JSON key.
        ''' </summary>
        <Serializable, JsonObject>
        Public Class ComplianceEntry
            <JsonProperty("alert")>
            Public Alert As ComplianceAlert
            <JsonProperty("action")>
            Public Action As String
            <JsonProperty("response")>
            Public Response As String
            ''' <summary>
            ''' The JSON key "file" fills SourceMsgID, so the key and the member name differ.
            ''' </summary>
            <JsonProperty("file")>
            Public SourceMsgID As String

        End Class
        Public Class sender_check_email
            Public address As String
            Public name As String
            Public send_on_behalf_of As String
        End Class

        ''' <summary>
        ''' responses starts empty, so a reply without that key still gives a list that can be
        ''' looped over.
        ''' </summary>
        Public Class API_CheckEmailOutput
            Public synccode As Integer
            Public action As String
            Public responses As New List(Of API_CheckEmailOutputResponse)
            Public timings As New API_check_timings
        End Class

        Public Class API_CheckEmailOutputResponse
            Public message As String
            Public more_details As String
            Public action As String
            Public product As String
            ''' <summary>
            ''' Nullable, so a missing or null log_id deserializes to Nothing instead of 0.
            ''' </summary>
            Public log_id As Integer?
            Public show_justification As Boolean
            ''' <summary>
            ''' Read from the JSON key justification_presets rather than from the field name.
            ''' </summary>
            <JsonProperty("justification_presets")>
            Public justifications As New List(Of PresetJustificationEntry)
            Public show_request_override As Boolean
            Public yes_and_add As New List(Of String)
            Public compliance_alert_data As New List(Of ComplianceAlert)
            Public tick_recipients As New List(Of String)
            ''' <summary>
            ''' Has no initializer, so it is Nothing when the JSON lacks message_box, unlike the
            ''' list fields above.
            ''' </summary>
            <JsonProperty("message_box")>
            Public MessageBox As CheckEmailOutputResponseMessageBox
        End Class

        ''' <summary>
        ''' Carries the same message in two forms, plaintext and rtf, each as a
        ''' CheckEmailOutputResponseText.
        ''' </summary>
        Public Class CheckEmailOutputResponseMessageBox
            <JsonProperty("plaintext")>
            Public PlainText As CheckEmailOutputResponseText
            <JsonProperty("rtf")>
            Public RTF As CheckEmailOutputResponseText
        End Class

        Public Class CheckEmailOutputResponseText
            <JsonProperty("more_details")>
            Public MoreDetails As String
            <JsonProperty("text")>
            Public Text As String
            <JsonProperty("icon")>
            Public Icon As String
        End Class
        ''' <summary>
        ''' Splits a body into current and old text, with the message kind held as a string.
        ''' </summary>
        Public Class emailBodyData
            Public current As String
            Public old As String
            Public emailType As String
        End Class

        ''' <summary>
        ''' Has the same rule_id and extension list as ruleCheck, so its values can be copied across
        ''' field by field.
        ''' </summary>
        Public Class extensionTrack
            Public rule_id As Integer
            Public attachment_extensions_triggered As New List(Of String)
        End Class
        ''' <summary>
        ''' Pairs a rule_id with keywordInput entries, matching ruleCheck's keywords field.
        ''' </summary>
        Public Class keywordTrack
            Public rule_id As Integer
            Public keywords As New List(Of keywordInput)
        End Class
        ''' <summary>
        ''' The lists and dictionaries start empty, and check_enabled defaults to False.
        ''' </summary>
        Public Class spoof_data
            Public timestamp As DateTime
            Public message_id As String
            Public check_enabled As Boolean
            Public recipient_list As New Dictionary(Of String, spoof_recipient)
            Public whitelist As New List(Of String)
            Public blacklist As New List(Of String)
            Public recipient_flags As New Dictionary(Of String, flag_spoof_recipient)
        End Class
    End Class
End Module
