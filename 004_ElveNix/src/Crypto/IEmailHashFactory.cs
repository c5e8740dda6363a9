/*
 * Looks up an email hash by name, or returns the latest hash version.
 */
namespace ElveNix.Crypto
{
	public interface IEmailHashFactory
	{
		IEmailHash GetEmailHash(string emailHashName);
		IEmailHash GetLatestEmailHashVersion();
	}
}
