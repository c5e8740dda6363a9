/*
 * The kinds of extraction method, from keyword and regex to HTML tag and Sashimi, with zero
 * meaning unknown.
 */
namespace ElveNix.IO
{
    public enum MethodType
	{
		unknown = 0,
		keyword = 1,
		text = 2,
		regex = 3,
		metadata = 4,
		mapi_property = 5,
		html_tag = 6,
		sashimi = 7
	}
}
