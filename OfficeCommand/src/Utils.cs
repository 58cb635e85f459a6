/*
 * Maps an application name to OfficeApplicationEnum by looking for a known product name inside it.
 */
using System;

namespace OfficeCommand {
	public static class Utils {
        public static OfficeApplicationEnum ToEnum(this string application) {
			if (string.IsNullOrWhiteSpace(application)) {
				throw new Exception("Application is required");
			}

			// The checks run in order, ignore case, and the first contained name wins, so
			// "WINWORD.EXE" gives Word; empty or unmatched input throws.
			if (application.IndexOf("word", StringComparison.OrdinalIgnoreCase) > -1) {
				return OfficeApplicationEnum.Word;
			}
			if (application.IndexOf("excel", StringComparison.OrdinalIgnoreCase) > -1) {
				return OfficeApplicationEnum.Excel;
			}
			if (application.IndexOf("powerpoint", StringComparison.OrdinalIgnoreCase) > -1) {
				return OfficeApplicationEnum.Powerpoint;
			}
			if (application.IndexOf("outlook", StringComparison.OrdinalIgnoreCase) > -1) {
				return OfficeApplicationEnum.Outlook;
			}

			throw new Exception(application + " is invalid");
		}
	}
}
