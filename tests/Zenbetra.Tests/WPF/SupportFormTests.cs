/*
 * Tests SupportFormData's validation messages, change notifications and text report, plus
 * SupportFormVM's page switching and commands. They also check that the compiled BAML views
 * contain binding paths that resolve to properties on their view-models. RecordingReport stands in
 * for both callback interfaces and logs each call as a tagged string. One list therefore shows the
 * order of reports, messages and connection tests. FillIssue gives every field in Required a value
 * that passes validation.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Resources;
using System.Text;
using Xunit;
using Zenbetra.Outlook.WPF.Models;
using Zenbetra.Outlook.WPF.ViewModels;

namespace Zenbetra.Tests.WPF
{
    // The support form's model and view-models; its windows need WPF and are not run here, only
    // their compiled XAML is read.
    public class SupportFormTests
    {
        /// <summary>
        /// Each call is appended with a prefix, e.g. DoReport on a form described "X" adds
        /// "report:X".
        /// </summary>
        private class RecordingReport : ISubmitReport, IConnectionTest
        {
            public readonly List<string> Calls = new List<string>();
            public void DoReport(SupportFormData form) => Calls.Add("report:" + form.Description);
            public void ShowZenbetraMessageBox(string message) => Calls.Add("message:" + message);
            public void RunConnectionTest() => Calls.Add("connection");
        }

        /// <summary>
        /// The property names passed to the form's indexer; their order matches the expected
        /// messages in the first test.
        /// </summary>
        private static readonly string[] Required = { "IssueDate", "IssueHour", "IssueMinute", "Description", "IsIssueReproducible", "IssueOccurency" };

        private static void FillIssue(SupportFormData data)
        {
            data.IssueDate = new DateTime(2024, 3, 5);
            data.IssueHour = "09";
            data.IssueMinute = "05";
            data.Description = "Outlook froze on send";
            data.IssueOccurency = "First time";
            data.IsIssueReproducible = "No";
        }

        [Fact]
        public void RequiredFieldsReportTheirMessagesUntilFilled()
        {
            // A description of only spaces still counts as missing, as the fourth expected message
            // shows.
            var data = new SupportFormData { Description = "   " };
            Assert.False(data.IsValid);
            // The indexer returns a field's message. Hour and minute share the time message, and
            // the two option fields share the select message.
            Assert.Equal(new[] { "Please enter a valid date.", "Please enter a valid time.", "Please enter a valid time.",
                                 "Please enter a description.", "Please select an option.", "Please select an option." },
                         Array.ConvertAll(Required, name => data[name]));

            FillIssue(data);
            Assert.True(data.IsValid);
            // Once filled, each field's indexer returns an empty string, not null.
            Assert.All(Required, name => Assert.Equal(string.Empty, data[name]));

            // Clearing one field makes the form invalid again, so IsValid reflects the current
            // values.
            data.IssueMinute = "";
            Assert.False(data.IsValid);
        }

        [Fact]
        public void ChangesRaiseTheDerivedFlags()
        {
            var data = new SupportFormData();
            var raised = new List<string>();
            data.PropertyChanged += (s, e) => raised.Add(e.PropertyName);
            data.IssueHour = "10";
            data.FoldersCount = "3";
            // Each setter raises its own name and then its derived flag: IssueHour then IsValid,
            // FoldersCount then IsDataLoaded.
            Assert.Equal(new[] { "IssueHour", "IsValid", "FoldersCount", "IsDataLoaded" }, raised);

            data.EmailsCount = "40";
            data.ZenbetraConnectionStatus = false;
            data.ExchangeConnectionStatus = true;
            // Both counts and two statuses are set, one of them false, yet IsDataLoaded stays
            // false. Only assigning the third status makes it true, so a false status still counts
            // as loaded.
            Assert.False(data.IsDataLoaded);
            data.InternetConnectionStatus = true;
            Assert.True(data.IsDataLoaded);
        }

        [Fact]
        public void TextReportCarriesDiagnosticsAndIssue()
        {
            var data = new SupportFormData { OutlookVersion = "16.0", ProfileName = "Work", InternetConnectionStatus = true, RegistryData = "Key=1" };
            FillIssue(data);
            // Splitting on Environment.NewLine and keeping empty entries lets whole lines be
            // matched exactly.
            var lines = data.ToString().Split(new[] { Environment.NewLine }, StringSplitOptions.None);

            Assert.Contains("Outlook Version = 16.0", lines);
            Assert.Contains("Profile Name = Work", lines);
            Assert.Contains("Internet Connection Status = True", lines);
            // An unset status prints as nothing after "= ".
            Assert.Contains("Exchange Connection Status = ", lines);
            // The date uses the current culture's short format, so the expected line is built the
            // same way.
            Assert.Contains("Issue date - " + new DateTime(2024, 3, 5).ToShortDateString(), lines);
            // Hour "09" and minute "05" are joined as "09:05".
            Assert.Contains("Issue Time (UTC) - 09:05", lines);
            Assert.Contains("Description = Outlook froze on send", lines);
            // Registry data is printed on the line after its own header.
            Assert.Equal("Key=1", lines[Array.IndexOf(lines, "Registry Data = ") + 1]);
        }

        [Fact]
        public void PagesSwitchBetweenOverviewAndReport()
        {
            var vm = new SupportFormVM();
            Assert.IsType<OverviewVM>(vm.CurrentViewModel);
            var raised = new List<string>();
            vm.PropertyChanged += (s, e) => raised.Add(e.PropertyName);

            vm.ReportIssue.Execute(null);
            var report = Assert.IsType<SubmitReportVM>(vm.CurrentViewModel);
            Assert.True(vm.IsSubmitReportView);
            // Switching to the report page raises CurrentViewModel and then IsSubmitReportView.
            Assert.Equal(new[] { "CurrentViewModel", "IsSubmitReportView" }, raised);

            // The command parameter is the chosen option, and it is written into the shared
            // SupportData.
            report.SelectIssueOccurencyCommand.Execute("A few times a day");
            report.IsIssueReproducibleCommand.Execute("Yes");
            Assert.Equal("A few times a day", vm.SupportData.IssueOccurency);
            Assert.Equal("Yes", vm.SupportData.IsIssueReproducible);

            report.ReturnOverviewCommand.Execute(null);
            // Returning builds a new overview whose CurrentMain is the same SupportFormVM.
            Assert.Same(vm, Assert.IsType<OverviewVM>(vm.CurrentViewModel).CurrentMain);
            Assert.False(vm.IsSubmitReportView);
        }

        [Fact]
        public void SubmitReportsOnlyAValidForm()
        {
            var callbacks = new RecordingReport();
            var vm = new SupportFormVM { DoReportCallback = callbacks, ConnectionCallback = callbacks };

            // On an empty form, submit shows the fill-in message instead of reporting; after
            // FillIssue the second submit reports.
            vm.SubmitReport.Execute(null);
            FillIssue(vm.SupportData);
            vm.SubmitReport.Execute(null);
            ((OverviewVM)vm.CurrentViewModel).RunConnecttionTest.Execute(null);

            Assert.Equal(new[] { "message:Please make sure all the required information has been filled in.",
                                 "report:Outlook froze on send", "connection" }, callbacks.Calls);
        }

        /// <summary>The window and its views are compiled into the assembly and bind members their view-model has.</summary>
        [Theory]
        [InlineData("src/supportformui.baml", typeof(SupportFormVM), "CurrentViewModel")]
        [InlineData("src/views/overview.baml", typeof(OverviewVM), "CurrentMain.SupportData.FoldersCount|CurrentMain.SupportData.EmailsCount|" +
            "CurrentMain.SupportData.ZenbetraConnectionStatus|CurrentMain.SupportData.ExchangeConnectionStatus|CurrentMain.SupportData.InternetConnectionStatus|" +
            "RunConnecttionTest|CurrentMain.ReportIssue")]
        [InlineData("src/views/submitreportview.baml", typeof(SubmitReportVM), "CurrentMain.SupportData.IssueDate|CurrentMain.SupportData.IssueHour|" +
            "CurrentMain.SupportData.IssueMinute|CurrentMain.SupportData.Description|SelectIssueOccurencyCommand|IsIssueReproducibleCommand|" +
            "ReturnOverviewCommand|CurrentMain.SubmitReport")]
        public void ViewsBindTheirViewModels(string baml, Type viewModel, string paths)
        {
            var assembly = typeof(SupportFormVM).Assembly;
            // WPF compiles XAML pages as BAML into the "<assembly name>.g.resources" container,
            // keyed by lower-case path.
            var resources = new ResourceReader(assembly.GetManifestResourceStream(assembly.GetName().Name + ".g.resources"));
            var entry = resources.Cast<DictionaryEntry>().Single(e => (string)e.Key == baml);
            var bytes = new MemoryStream();
            ((Stream)entry.Value).CopyTo(bytes);
            // ASCII decoding keeps the ASCII property names stored in the binary BAML, so Contains
            // can find them.
            var text = Encoding.ASCII.GetString(bytes.ToArray());

            foreach (var path in paths.Split('|'))
            {
                Assert.Contains(path, text);
                // Each dotted segment is looked up as a property of the previous segment's type.
                // For example, "CurrentMain.SupportData.FoldersCount" goes from OverviewVM through
                // CurrentMain and SupportData. A missing name yields null, which then stays null.
                Assert.NotNull(path.Split('.').Aggregate(viewModel, (type, name) => type?.GetProperty(name)?.PropertyType));
            }
        }
    }
}
