/*
 * Declares a named email-header hash that can be computed from a header string, a string sequence
 * or MimeKit Header objects.
 */
using System.Collections.Generic;
using MimeKit;

namespace ElveNix.Crypto
{
	public interface IEmailHash
	{
		string EmailHashName { get; }
		string ComputeHash(string headers);
		string ComputeHash(IEnumerable<string> headers);
		string ComputeHash(IEnumerable<Header> headers);
	}
}
