/*
 * Fills the hour and minute combo boxes of the report view with two-digit strings, each list
 * starting with an empty entry.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace Zenbetra.Outlook.WPF.Views
{
    /// <summary>
    /// Interaction logic for SubmitReportView.xaml
    /// </summary>
    public partial class SubmitReportView : UserControl
    {
        /// <summary>
        /// The leading empty string gives the lists 25 and 61 items: the blank entry, then 00 to 23
        /// or 00 to 59.
        /// </summary>
        public List<string> HourList = new List<string> { "" };
        public List<string> MinutesList = new List<string> { "" };

        public SubmitReportView()
        {
            InitializeComponent();
            for (int i = 0; i < 24; i++)
            {
                // The format "00" pads single digits, so 7 becomes "07".
                HourList.Add(i.ToString("00"));
            }
            hourComboBox.ItemsSource = HourList;

            for (int i = 0; i < 60; i++)
            {
                MinutesList.Add(i.ToString("00"));
            }
            minuteComboBox.ItemsSource = MinutesList;
        }
    }
}
