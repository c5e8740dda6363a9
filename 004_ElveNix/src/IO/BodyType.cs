/*
 * Names the kind of body text: unknown, plain text or HTML.
 */
namespace ElveNix.IO
{
    public enum BodyType
    {
        unknown = 0,
        plain_text = 1,
        html = 2
    }
}
