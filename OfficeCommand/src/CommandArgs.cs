/*
 * Turns the raw command-line array into an application, an action, a document identifier and a
 * process id, and can render them back as a command string. Parse handles bringtofront separately
 * from every other action. All other actions read the application from the first argument and take
 * an optional -docId pair.
 */
using System;
using System.Text;

namespace OfficeCommand {
    public class CommandArgs {
        public OfficeApplicationEnum Application { get; set; }
        public string Action { get; set; }
        public string DocumentIdentifier { get; set; }
        public int ProcessId { get; set; }

        public static CommandArgs Parse(string[] args) {
            if (args.Length < 2) {
                throw new ArgumentException("Invalid parameters: an application and action is required.");
            }

            // bringtofront is matched without regard to case but stored lowercase, so the action
            // switch in Program finds it; the id is read from index 2, as in "bringtofront -pid
            // 4321".
            if (string.Equals(Get(args, 0), "bringtofront", StringComparison.OrdinalIgnoreCase)) {
                if (args.Length != 3) {
                    throw new ArgumentException("Invalid parameters for bringtofront: bringtofront -pid <processId> is required.");
                }
                if (!int.TryParse(Get(args, 2), out int processId)) {
                    throw new ArgumentException("Invalid parameters for bringtofront: processId must be an integer.");
                }
                return new CommandArgs {
                    Action = "bringtofront",
                    ProcessId = processId
                };
            }

            // ToEnum throws for an empty or unrecognised name, so a bad first argument fails here.
            OfficeApplicationEnum app = Get(args, 0).ToEnum();
            string action = Get(args, 1);
            // Get returns null past the end, so "word close" gives a null docId while "word close
            // -docId a.docx" gives "a.docx".
            string docId = string.Equals(Get(args, 2), "-docId", StringComparison.OrdinalIgnoreCase) ? Get(args, 3) : null;
            
            return new CommandArgs {
                Application = app,
                Action = action,
                DocumentIdentifier = docId
            };
        }

        /// <summary>
        /// Out-of-range indexes are caught and answered with defaultValue, which lets callers probe
        /// optional positions.
        /// </summary>
        private static string Get(string[] args, int index, string defaultValue = null) {
            try {
                return args[index];
            } catch {
                return defaultValue;
            }
        }

        public override string ToString() {
            var sb = new StringBuilder();

            sb.Append(Application.ToString().ToLower() + " ");
            sb.Append(Action + " ");
            if (!string.IsNullOrEmpty(DocumentIdentifier)) {
                sb.Append("-docId \"" + DocumentIdentifier + "\"");
            }

            // Trim drops the trailing space left when there is no document identifier.
            return sb.ToString().Trim();
        }
    }
}
