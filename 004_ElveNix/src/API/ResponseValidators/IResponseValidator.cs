/*
 * Judges an HttpResponseMessage as valid or not, and carries a settable callback delegate that
 * takes a validity flag.
 */
using System.Net.Http;

namespace ElveNix.API.ResponseValidators
{
	public delegate void ResponseVerifiedDelegate(bool responseValid);
	public interface IResponseValidator
	{
		bool Verify(HttpResponseMessage message);
		ResponseVerifiedDelegate OnResponseVerified { get; set; }
	}

}
