/*
 * Outcome codes for a scan, covering success, timeout and error, archive and folder limits, and
 * empty, spanned or corrupt files.
 */
namespace ElveNix.IO
{
	public enum FoundationCode
	{
		timeout = 0,
		error = 1,
		success = 2,
		did_not_scan = 3,
		zip_limit_reached = 4,
		folder_limit_reached = 5,
		zero_bytes = 6,
		empty_archive = 7,
		spanned_archive = 8,
		corrupt_file = 9
	}
}
