/*
 * Contract for submitting support form data and showing a message box.
 */
namespace Zenbetra.Outlook.WPF.Models
{
    public interface ISubmitReport
    {
        void DoReport(SupportFormData form);
        void ShowZenbetraMessageBox(string message);
    }
}
