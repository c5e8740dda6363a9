/*
 * Integration tests that drive ApiClient against the service at StandInService.Url and check what
 * it answers or stores. Each test makes a fresh random user, so records the service keeps per user
 * don't mix between tests. Uploads go through Pack, which turns a payload into JSON, gzips it and
 * base64-encodes it. Some tests write fixture files into StandInService.DataFolder (rules.json) or
 * read files the service writes there (addin_log.jsonl, state.json). Several tests chain calls: an
 * upload, a user response or an AD group update comes first, then a status, sync or AD query reads
 * the result back.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;
using Zenbetra.API;
using Zenbetra.API.Model.ApiExternal.CheckEmail;
using Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse;
using Zenbetra.API.Model.ApiExternal.GetAdSync;
using Zenbetra.API.Model.ApiExternal.UpdateAdGroups;
using Zenbetra.API.Model.ApiExternal.GetLastSync;
using Zenbetra.API.Model.ApiExternal.SyncDownRules;
using Zenbetra.API.Model.ApiExternal.SyncProgress;
using Zenbetra.API.Model.Core.V1.SyncedUserCheckin;
using Zenbetra.API.Model.Core.V1.UpdateEmail;
using Zenbetra.API.Model.Scribe.V1.Emails.Feedback;
using Zenbetra.API.Model.Scribe.V1.Emails.Status;
using Zenbetra.API.Model.Telemetry.V1;
using Zenbetra.API.Model.Telemetry.V1.Metrics;

namespace Zenbetra.Tests.API
{
    public class ApiClientTests
    {
        private const string Token = "local-token";

        private static string NewUser() => $"u{Guid.NewGuid():N}@corp.example";

        private static ApiClient Client(string user) => new ApiClient(new TAPIConfig
        {
            BaseAddress = StandInService.Url,
            ApiToken = Token,
            Username = user,
            Client = ApiClient.CLIENT_OUTLOOK,
            ClientVersion = "1.0",
        });

        /// <summary>JSON, gzip, base64: the way the add-in packs what it uploads.</summary>
        private static string Pack(object value)
        {
            // The GZipStream must be disposed before ToArray, because disposal writes the final
            // compressed block and the gzip footer; leaveOpen true keeps the MemoryStream usable
            // after that.
            var gzipped = new MemoryStream();
            using (var gzip = new GZipStream(gzipped, CompressionMode.Compress, true))
            {
                byte[] json = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value));
                gzip.Write(json, 0, json.Length);
            }
            return Convert.ToBase64String(gzipped.ToArray());
        }

        /// <summary>
        /// LastEmail comes from the last array element, so at least one email is required, since
        /// Last() throws on an empty array; UploadCount always equals the number of emails passed.
        /// </summary>
        private static Task<Response> Upload(ApiClient client, string user, bool manual, params Email[] emails)
        {
            return client.UploadEmailsAsync(new EmailUpload
            {
                Action = "update_email", ApiToken = Token, Username = user, Version = "1.0", Hostname = "pc1",
                UploadCount = emails.Length,
                CompressedEmails = Pack(emails),
                LastEmail = new LastEmail { MessageId = emails.Last().MessageId, Timestamp = emails.Last().Timestamp },
                BadEmails = new BadEmails { NoRecipientCount = 1 },
                IsManualUpload = manual,
            });
        }

        private static Email NewEmail(DateTime time, params string[] recipients) => new Email
        {
            ZenbetraEmailId = Guid.NewGuid().ToString("N"),
            MessageId = $"<{Guid.NewGuid():N}@corp.example>",
            Timestamp = time,
            Subject = "Report",
            Recipients = recipients.Select(r => new Contact { Address = r, EmailDomain = r.Split('@')[1] }).ToList(),
            Sender = new Sender { Address = "me@corp.example" },
        };

        /// <summary>
        /// &amp;&amp; binds tighter than ||, so this accepts any success status, or a 400 whose
        /// error body has code EMAIL_NOT_FOUND; .Result reads the body synchronously.
        /// </summary>
        private static bool FeedbackValidator(HttpResponseMessage message) =>
            message.IsSuccessStatusCode || message.StatusCode == HttpStatusCode.BadRequest
            && new Response<Error>(message.Content.ReadAsStringAsync().Result).DeserialisedResponse?.Code == "EMAIL_NOT_FOUND";

        [Fact]
        public async Task Ping_Succeeds()
        {
            Assert.True((await Client(NewUser()).CheckEndPointAsync()).IsSuccessful);
        }

        [Fact]
        public async Task Checkin_ReturnsSettingsWithUserValues()
        {
            string user = NewUser();
            var now = new DateTime(2024, 6, 15, 12, 0, 0);
            // The request asks for 1 month and 2 days of cached mail before LocalTime, and the
            // assertions below read that back from the raw JSON.
            var response = await Client(user).SyncedUserCheckinAsync(new SettingsInput { Token = Token, UserName = user, LocalTime = now, MonthsCached = 1, DaysCached = 2 });

            var settings = JObject.Parse(response.RawResponse);
            Assert.Equal(0, (int)settings["synccode"]);
            Assert.Contains("corp.example", settings["internal_domains"].Values<string>());
            // The cutoff subtracts the months first and then the days: 2024-06-15 12:00 minus 1
            // month is 2024-05-15 12:00, and minus 2 days is 2024-05-13 12:00.
            Assert.Equal(now.AddMonths(-1).AddDays(-2), (DateTime)settings["sync_cutoff_date"]);
            Assert.False((bool)settings["has_finished_initial_syncing"]);
        }

        [Fact]
        public async Task LastSync_FollowsNonManualUploads()
        {
            string user = NewUser();
            var client = Client(user);
            // The lambda sends a new get_last_sync request on every call, so each assertion sees
            // the service's current sync point.
            Func<Task<JObject>> lastSync = async () => JObject.Parse((await client.GetLastSyncAsync(new LastSyncDateInput
            { CrAction = "get_last_sync", ApiToken = Token, Username = user, UserDomain = "corp.example" })).RawResponse);

            // A user that has uploaded nothing gets an empty message_id rather than a missing
            // field.
            Assert.Equal("", (string)(await lastSync())["message_id"]);

            var first = NewEmail(new DateTime(2024, 5, 1, 9, 0, 0), "a@corp.example");
            Assert.Equal(0, (int)JObject.Parse((await Upload(client, user, false, first)).RawResponse)["synccode"]);
            Assert.Equal(first.MessageId, (string)(await lastSync())["message_id"]);

            // A manual upload never moves the sync point, even with a newer email.
            await Upload(client, user, true, NewEmail(new DateTime(2024, 5, 2), "a@corp.example"));
            Assert.Equal(first.MessageId, (string)(await lastSync())["message_id"]);
        }

        [Fact]
        public async Task UploadThenPoll_GivesComputedStatuses()
        {
            string user = NewUser();
            var client = Client(user);
            // One email has an outside recipient and one has only corp.example recipients, so the
            // two should get different computed statuses.
            var external = NewEmail(DateTime.Now, "colleague@corp.example", "someone@outside.example");
            var internalOnly = NewEmail(DateTime.Now, "colleague@corp.example");
            Assert.True((await Upload(client, user, false, external, internalOnly)).IsSuccessful);

            // The list includes an id that was never uploaded, to check that the service answers
            // it with NotFound rather than leaving it out.
            var response = await client.GetEmailStatusAsync(new List<string> { external.ZenbetraEmailId, internalOnly.ZenbetraEmailId, "never-uploaded" }, PollerType.fast_poller);
            // ToDictionary throws if the service returns the same id twice, so this also checks
            // that each id has a single status.
            var statuses = response.DeserialisedResponse.Emails.ToDictionary(s => s.Id);

            Assert.Equal(EmailStatusType.failed, statuses[external.ZenbetraEmailId].Status);
            Assert.True(statuses[external.ZenbetraEmailId].HasWarningPane);
            // Single() on both the triggers and the actions requires exactly one trigger carrying
            // exactly one WarningPane action.
            Assert.Equal(TriggerActionType.WarningPane, statuses[external.ZenbetraEmailId].FilterTriggers.Single().TriggerActions.Single().Action);
            Assert.Equal(EmailStatusType.CheckComplete, statuses[internalOnly.ZenbetraEmailId].Status);
            Assert.Equal(EmailStatusType.NotFound, statuses["never-uploaded"].Status);
        }

        [Fact]
        public async Task Feedback_ResolvesWarning_AndUnknownIdCountsAsDone()
        {
            string user = NewUser();
            var client = Client(user);
            // The only recipient is outside the domain, so the email starts with a warning that
            // the feedback below can resolve.
            var email = NewEmail(DateTime.Now, "someone@outside.example");
            await Upload(client, user, false, email);

            // The ExpandPanel feedback is enough to make the slow poller report the email as
            // Resolved.
            Assert.True((await client.SubmitUserEmailFeedbackAsync(user, email.ZenbetraEmailId, EmailUpdateType.ExpandPanel, FeedbackValidator)).IsSuccessful);
            var status = (await client.GetEmailStatusAsync(new List<string> { email.ZenbetraEmailId }, PollerType.slow_poller)).DeserialisedResponse.Emails.Single();
            Assert.Equal(EmailStatusType.Resolved, status.Status);
            Assert.True(status.IsResolved);

            // The service answers an unknown id with 400 EMAIL_NOT_FOUND, and FeedbackValidator
            // makes that count as successful.
            Assert.True((await client.SubmitUserEmailFeedbackAsync(user, "never-uploaded", EmailUpdateType.Deleted, FeedbackValidator)).IsSuccessful);
        }

        [Fact]
        public async Task SyncDownRules_GivesValidIdsAndChangesSinceSnapshot()
        {
            string user = NewUser();
            var snapshot = new DateTime(2024, 3, 1);
            // This overwrites rules.json in the shared data folder. Rule 1 was modified a day
            // before the snapshot and rule 2 a day after it.
            File.WriteAllText(Path.Combine(StandInService.DataFolder, "rules.json"), new JArray(
                new JObject { ["rule_id"] = 1, ["modified"] = snapshot.AddDays(-1), ["is_relevant"] = true },
                new JObject { ["rule_id"] = 2, ["modified"] = snapshot.AddDays(1), ["is_relevant"] = true }).ToString());

            var rules = JObject.Parse((await Client(user).SyncDownRulesAsync(new RuleSyncInput
            { ApiToken = Token, Username = user, RbUsername = user, UserDomain = "corp.example", SnapshotTimestamp = snapshot })).RawResponse);

            // Both rules are listed as valid ids, but only rule 2, changed after the snapshot,
            // comes back in rule_updates.
            Assert.Equal(new[] { 1, 2 }, rules["rule_ids"].Values<int>());
            Assert.Equal(2, (int)rules["rule_updates"].Single()["rule_id"]);
        }

        [Fact]
        public async Task CheckEmail_WarnsOfOutsideRecipientsAndBlocksBlockedAttachments()
        {
            string user = NewUser();
            // The outside address is in mixed case and one attachment is an executable, so both
            // the recipient check and the attachment check have something to report.
            var email = new JObject
            {
                ["recipients"] = new JArray(new JObject { ["address"] = "colleague@corp.example" }, new JObject { ["address"] = "Partner@Outside.example" }),
                ["attachments"] = new JArray(new JObject { ["name"] = "report.pdf" }, new JObject { ["name"] = "setup.exe" }),
            };
            var response = await Client(user).CheckEmailAsync(new CheckEmailInput { CrAction = "check_email", ApiToken = Token, Username = user, JsonCompressed = Pack(email) });

            var answer = JObject.Parse(response.RawResponse);
            Assert.Equal(0, (int)answer["synccode"]);
            var responses = answer["responses"].ToDictionary(r => (string)r["product"]);
            // The guardian response lists only the outside recipient, lowercased, and leaves out
            // the internal colleague.
            Assert.Equal(new[] { "partner@outside.example" }, responses["guardian"]["yes_and_add"].Values<string>());
            Assert.Contains("setup.exe", (string)responses["enforcer"]["message"]);
            Assert.Equal("Block", (string)responses["enforcer"]["action"]);
            // Two distinct log_id values show that each product's response is logged separately.
            Assert.Equal(2, answer["responses"].Select(r => (int)r["log_id"]).Distinct().Count());
        }

        [Fact]
        public async Task SyncProgress_IsAccepted()
        {
            string user = NewUser();
            var response = await Client(user).SyncProgressAsync(new SyncProgressInput { ApiToken = Token, Username = user, SyncType = "ics", EmailCount = 10 });
            Assert.Equal(0, (int)JObject.Parse(response.RawResponse)["synccode"]);
        }

        [Fact]
        public async Task UserResponse_AddedAddressNoLongerTriggers()
        {
            string user = NewUser();
            var client = Client(user);
            // Answering "yes" for product rb and adding the mixed-case address to "to" marks that
            // address as accepted for this user.
            var input = new CheckEmailUserResponseInput { ApiToken = Token, Username = user };
            input.Responses.Add(new CheckEmailUserResponseProduct { Product = "rb", LogId = 7, Response = "yes" });
            input.AddEmail["to"] = new List<string> { "Partner@Outside.example" };
            Assert.True((await client.UserResponseAsync(input)).IsSuccessful);

            var email = NewEmail(DateTime.Now, "partner@outside.example");
            await Upload(client, user, false, email);
            var status = (await client.GetEmailStatusAsync(new List<string> { email.ZenbetraEmailId }, PollerType.fast_poller)).DeserialisedResponse.Emails.Single();
            // Because the address was added, an email to its lowercase form completes without a
            // warning, so the stored address is matched without regard to case.
            Assert.Equal(EmailStatusType.CheckComplete, status.Status);
        }

        [Fact]
        public async Task AddinLog_PostsFlatMetric_AndRefusesNesting()
        {
            string user = NewUser();
            var metric = new GenericMetric(Token, user, "1.0") { Action = "Metrics" };
            // Add and the indexer both set top-level keys, and each key becomes a top-level field
            // of the logged line.
            metric.Add("uploaded_emails", 3);
            metric["check_state"] = "Success";
            Assert.True((await Client(user).PostToAddinLogAsync(metric)).IsSuccessful);
            // The file holds one JSON object per line; the random user makes Single find exactly
            // the line from this post.
            var logged = File.ReadAllLines(Path.Combine(StandInService.DataFolder, "addin_log.jsonl"))
                .Select(JObject.Parse).Single(l => (string)l["username"] == user);
            Assert.Equal(3, (int)logged["uploaded_emails"]);
            Assert.Equal("Success", (string)logged["check_state"]);

            metric.Add("nested", new { depth = 2 });
            // A nested object value makes PostToAddinLogAsync throw JsonException rather than
            // return a failed response.
            await Assert.ThrowsAsync<JsonException>(() => Client(user).PostToAddinLogAsync(metric));
        }

        /// <summary>
        /// Adds a "checks" map to RootMetricModel, so the stored metric shows that fields of a
        /// derived model are posted too.
        /// </summary>
        private class CheckMetrics : RootMetricModel
        {
            [JsonProperty("checks")]
            public Dictionary<string, int> Checks { get; set; }
        }

        [Fact]
        public async Task Metrics_AreKeptPerUser()
        {
            string user = NewUser();
            var client = Client(user);
            Assert.True((await client.PostMetricsAsync(new CheckMetrics { Checks = new Dictionary<string, int> { ["sent"] = 2 } })).IsSuccessful);
            Assert.True((await client.PostMetricsAsync(new CheckMetrics { Checks = new Dictionary<string, int> { ["sent"] = 5 } })).IsSuccessful);

            var state = JObject.Parse(File.ReadAllText(Path.Combine(StandInService.DataFolder, "state.json")));
            var metrics = state["Users"][user]["Metrics"];
            // Both posts are kept in the order they were sent, under this user's entry in
            // state.json.
            Assert.Equal(new[] { 2, 5 }, metrics.Select(m => (int)m["checks"]["sent"]));
        }

        /// <summary>
        /// Updates = { … } adds to the collection the GroupsToUpdate instance already holds, so it
        /// relies on Updates being non-null after construction.
        /// </summary>
        private static GroupsToUpdate Members(string user, string group, params string[] members) => new GroupsToUpdate
        {
            ApiToken = Token, Username = user, ServerName = "dc1",
            Updates = { new GroupMember { Address = group, Emails = members.Select(m => new Address { EmailAddress = m }).ToList() } },
        };

        [Fact]
        public void UpdateADGroups_StoresMembershipChanges()
        {
            // A random domain keeps the groups of this test apart from those of other tests.
            string domain = $"d{Guid.NewGuid():N}.example", user = "admin@" + domain;
            var client = Client(user);
            Assert.True(client.UpdateADGroups(Members(user, "sales@" + domain, "a@" + domain, "b@" + domain)).IsSuccessful);
            // Each call asks the service again and expects exactly one stored group for this user.
            Func<Group> stored = () => new Response<GroupsToSync>(client.GetADSync(new RequestAdGroups { ApiToken = Token, Username = user })).DeserialisedResponse.GroupsByEmail.Single();
            int id = stored().Id;

            var update = Members(user, "sales@" + domain, "b@" + domain, "c@" + domain);
            // Passing the stored Id makes the second update change the existing group instead of
            // creating a new one.
            update.Updates[0].Id = id;
            Assert.True(client.UpdateADGroups(update).IsSuccessful);

            var group = stored();
            Assert.Equal(id, group.Id);
            // Members went from a, b to b, c, so c is the only addition and a is the only
            // deletion.
            Assert.Equal(new[] { "c@" + domain }, group.Additions);
            Assert.Equal(new[] { "a@" + domain }, group.Deletions);
        }

        [Fact]
        public void GetADSync_AnswersTheGroupsOfTheUsersDomain()
        {
            string user = $"a@d{Guid.NewGuid():N}.example", other = $"a@d{Guid.NewGuid():N}.example";
            // The group address is in corp.example while the user is in a random domain, so the
            // assertions show that groups are found by the uploading user's domain, not by the
            // group's address.
            Client(user).UpdateADGroups(Members(user, "team@corp.example", "b@corp.example"));

            var own = JObject.Parse(Client(user).GetADSync(new RequestAdGroups { ApiToken = Token, Username = user }).RawResponse);
            var others = JObject.Parse(Client(other).GetADSync(new RequestAdGroups { ApiToken = Token, Username = other }).RawResponse);
            Assert.Equal(new[] { "team@corp.example" }, own["ad_groups"].Select(g => (string)g["ad_address"]));
            // A user in another domain gets an empty ad_groups array rather than an error.
            Assert.Empty(others["ad_groups"]);
        }

        [Fact]
        public void IsResolved_TriggerWithoutActionsPasses()
        {
            // A trigger with no "actions" field deserialises with TriggerActions set to null, and
            // IsResolved still counts the email as resolved.
            var status = JsonConvert.DeserializeObject<EmailStatus>("{\"id\":\"e1\",\"status\":\"failed\",\"triggers\":[{\"filter_id\":1,\"log_id\":2}]}");
            Assert.Null(status.FilterTriggers.Single().TriggerActions);
            Assert.True(status.IsResolved);
        }
    }
}
