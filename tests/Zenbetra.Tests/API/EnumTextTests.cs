/*
 * Checks that enum members whose names differ from their JSON text still map to that text in both
 * directions: on reading, "pending", "delete_email" and "trash" become Checking,
 * SoftDeleteProhibitedMessage and HardDeleteEmails. On writing, Ignored and ExpandPanel become
 * "ignore" and "expanded".
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;
using Zenbetra.API.Model.Scribe.V1.Emails.Feedback;
using Zenbetra.API.Model.Scribe.V1.Emails.Status;

namespace Zenbetra.Tests.API
{
    public class EnumTextTests
    {
        [Fact]
        public void RenamedMembers_KeepTheirJsonText()
        {
            var status = JsonConvert.DeserializeObject<EmailStatus>("{\"id\":\"e\",\"status\":\"pending\",\"triggers\":[{\"actions\":[{\"action\":\"delete_email\",\"delete_method\":\"trash\"}]}]}");
            Assert.Equal(EmailStatusType.Checking, status.Status);
            var action = status.FilterTriggers[0].TriggerActions[0];
            Assert.Equal(TriggerActionType.SoftDeleteProhibitedMessage, action.Action);
            Assert.Equal(DeleteMethod.HardDeleteEmails, action.DeleteMethod);

            status.Status = EmailStatusType.Ignored;
            Assert.Equal("ignore", (string)JObject.Parse(JsonConvert.SerializeObject(status))["status"]);
            // EmailUpdates is used straight after construction, so it has to be created by the
            // EmailFeedbackRequest constructor.
            var feedback = new EmailFeedbackRequest();
            feedback.EmailUpdates.Add(new EmailUpdate { Feedback = EmailUpdateType.ExpandPanel });
            Assert.Equal("expanded", (string)JObject.Parse(JsonConvert.SerializeObject(feedback))["email_updates"][0]["feedback"]);
        }
    }
}
