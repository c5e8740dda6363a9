// Stand-in for Redemption's meeting request and its calendar entry (RDOMeetingItem.GetAssociatedAppointment,
// RDOAppointmentItem): the appointment of a meeting message, kept in the store's Calendar folder.
namespace Redemption
{
    public partial class RDOMeetingItem
    {
        private RDOAppointmentItem _appointment;

        /// <summary>The meeting's appointment in the Calendar; with AddToCalendar False, Nothing until one was added.</summary>
        public RDOAppointmentItem GetAssociatedAppointment(bool AddToCalendar)
        {
            if (_appointment == null && AddToCalendar)
            {
                var calendar = Store.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar);
                _appointment = new RDOAppointmentItem(calendar) { MessageClass = "IPM.Appointment", Subject = Subject, Body = Body };
                lock (calendar.Items.List)
                {
                    calendar.Items.List.Add(_appointment);
                }
            }
            return _appointment;
        }
    }

    public partial class RDOAppointmentItem : RDOMail
    {
        internal RDOAppointmentItem(RDOFolder folder) : base(folder)
        {
        }
    }
}
