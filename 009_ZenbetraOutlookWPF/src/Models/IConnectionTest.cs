/*
 * Contract for objects that can run a connection test on demand.
 */
namespace Zenbetra.Outlook.WPF.Models
{
    public interface IConnectionTest
    {
        void RunConnectionTest();
    }
}
