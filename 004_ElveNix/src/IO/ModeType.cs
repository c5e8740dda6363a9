/*
 * Direction of the mail being handled: inbound, outbound or journal, numbered from 0.
 */
namespace ElveNix.IO
{
    public enum ModeType
    {
        inbound = 0,
        outbound = 1,
        journal = 2
    }
}
