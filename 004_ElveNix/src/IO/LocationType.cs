/*
 * Where in an email data was found, such as body parts, the subject, headers, attachments and
 * attachment filenames, with zero meaning unknown.
 */
namespace ElveNix.IO
{
    public enum LocationType
    {
        unknown = 0,
        attachment_content = 1,
        body = 2,
        html_body = 3,
        subject = 4,
        new_body = 5,
        old_body = 6,
        header = 7,
        attachment = 8,
        email = 9,
        headers = 10,
        attachment_filename = 11,
        message = 12
    }
}
