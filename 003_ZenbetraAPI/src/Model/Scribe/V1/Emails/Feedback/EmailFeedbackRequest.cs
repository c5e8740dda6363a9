using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Feedback
{
    public class EmailFeedbackRequest : BaseModel
    {
        [JsonProperty("email_updates")]
        public List<EmailUpdate> EmailUpdates { get; set; } = new List<EmailUpdate>();
    }
}
