/*
 * Checks that equality on the Scribe models compares collections by their content, ignoring order.
 * Trigger lists that hold the same filters in any order are equal. Compliance.To lists match
 * regardless of order and of address case, but not when the addresses differ.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Xunit;
using Zenbetra.API.Model.Scribe.V1.Emails.Status;

namespace Zenbetra.Tests.Common
{
    public class GenericCompareTests
    {
        /// <summary>
        /// The message depends on the filter id, so triggers with different ids also differ in
        /// their actions.
        /// </summary>
        private static FilterTrigger Trigger(int filterId) => new FilterTrigger
        {
            FilterId = filterId,
            Address = "a@b.example",
            TriggerActions = new ObservableCollection<TriggerAction> { new TriggerAction { Action = TriggerActionType.WarningPane, Message = "m" + filterId } },
        };

        private static EmailStatus Status(params int[] filterIds)
        {
            var triggers = new ObservableCollection<FilterTrigger>();
            foreach (int id in filterIds)
                triggers.Add(Trigger(id));
            return new EmailStatus { Id = "e1", Status = EmailStatusType.failed, FilterTriggers = triggers };
        }

        [Fact]
        public void ScribeModels_CompareListsByContent()
        {
            // Status(1, 2) and Status(2, 1) hold the same triggers in opposite order and still
            // compare equal.
            Assert.Equal(Status(1, 2), Status(2, 1));
            Assert.NotEqual(Status(1, 2), Status(1, 3));

            var compliance = new Compliance { To = new List<string> { "A@x.example", "b@x.example" } };
            Assert.True(compliance.Equals(new Compliance { To = new List<string> { "B@X.example", "a@x.example" } }));
            Assert.False(compliance.Equals(new Compliance { To = new List<string> { "a@x.example", "c@x.example" } }));
        }
    }
}
