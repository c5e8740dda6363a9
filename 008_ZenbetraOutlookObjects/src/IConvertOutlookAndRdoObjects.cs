/*
 * Two-way conversion contract between a type T and its counterpart TU.
 */
namespace Zenbetra.Outlook.Objects
{
    public interface IConvertOutlookAndRdoObjects<T, TU>
    {
        TU ToRedemptionObject(T item);

        T ToOutlookObject(TU item);
    }
}
