/*
 * Unit tests fix the rules for command-line parsing, for mapping names to applications, for
 * filtering by log level and for the retry loop that closes documents. The log test changes the
 * shared Settings.Default level and restores it in a finally block. The retry tests drive
 * BaseOfficeAppCommand through a subclass whose close results come from a delegate, so every
 * attempt is counted.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using OfficeCommand.Commands;
using Xunit;

namespace OfficeCommand.Tests
{
    public class CommandArgsTests
    {
        [Fact]
        public void BringToFrontTakesOnlyAnIntegerProcessId()
        {
            // The action is stored in lowercase, so BringToFront parses as bringtofront, and the
            // text after -pid becomes an integer.
            var parsed = CommandArgs.Parse(new[] { "BringToFront", "-pid", "42" });
            Assert.Equal("bringtofront", parsed.Action);
            Assert.Equal(42, parsed.ProcessId);

            // A missing -pid, a -pid with no value and a value that is not an integer each throw
            // ArgumentException. For -pid with no value, the message carries the usage text.
            Assert.Throws<ArgumentException>(() => CommandArgs.Parse(new[] { "bringtofront" }));
            Assert.Contains("bringtofront -pid <processId>", Assert.Throws<ArgumentException>(() => CommandArgs.Parse(new[] { "bringtofront", "-pid" })).Message);
            Assert.Contains("must be an integer", Assert.Throws<ArgumentException>(() => CommandArgs.Parse(new[] { "bringtofront", "-pid", "abc" })).Message);
        }

        [Fact]
        public void DocIdIsReadOnlyAsTheThirdArgument()
        {
            // The -docId flag matches in any case, but only in third position. If the value is
            // missing or the flag comes later, DocumentIdentifier stays null and no error is
            // thrown.
            var parsed = CommandArgs.Parse(new[] { "excel", "close", "-DOCID", "2024-01-05T09:30:00Z" });
            Assert.Equal(OfficeApplicationEnum.Excel, parsed.Application);
            Assert.Equal("close", parsed.Action);
            Assert.Equal("2024-01-05T09:30:00Z", parsed.DocumentIdentifier);

            Assert.Null(CommandArgs.Parse(new[] { "word", "close", "x", "-docId", "1" }).DocumentIdentifier);
            Assert.Null(CommandArgs.Parse(new[] { "word", "close", "-docId" }).DocumentIdentifier);
        }

        [Fact]
        public void ToStringRebuildsTheRetryCommand()
        {
            var args = new CommandArgs { Application = OfficeApplicationEnum.Powerpoint, Action = "retryclose", DocumentIdentifier = "2024-01-05" };
            // ToString lowercases the application name and appends -docId with the identifier in
            // quotes only when an identifier is set. A null identifier leaves just the application
            // and the action.
            Assert.Equal("powerpoint retryclose -docId \"2024-01-05\"", args.ToString());
            args.DocumentIdentifier = null;
            Assert.Equal("powerpoint retryclose", args.ToString());
        }

        [Fact]
        public void ToEnumMatchesBySubstringInOrder()
        {
            // Names are matched by substring in enum order, so WINWORD.EXE and word-excel both
            // give Word, because Word is checked before Excel. Blank input and a name with no
            // match each throw a plain Exception with its own message.
            Assert.Equal(OfficeApplicationEnum.Word, "WINWORD.EXE".ToEnum());
            Assert.Equal(OfficeApplicationEnum.Word, "word-excel".ToEnum());
            Assert.Equal(OfficeApplicationEnum.Powerpoint, "PowerPoint".ToEnum());
            Assert.Equal(OfficeApplicationEnum.Outlook, "outlook".ToEnum());
            Assert.Equal("Application is required", Assert.Throws<Exception>(() => " ".ToEnum()).Message);
            Assert.Equal("notepad is invalid", Assert.Throws<Exception>(() => "notepad".ToEnum()).Message);
        }
    }

    public class LogFileTests
    {
        [Fact]
        public void OnlyLinesAtOrAboveTheSettingAreWritten()
        {
            // Settings.Default is one shared instance, so the level is set through its indexer and
            // reset to Trace in the finally block for the tests that follow.
            Properties.Settings.Default["LogLevel"] = "Warning";
            try
            {
                var name = "level-" + Guid.NewGuid();
                // The log file is written beside the assembly with a name that ends in a space,
                // the given name and .log. A random name therefore lets Single find only this
                // test's file.
                var log = new LogFile(name);
                log.LogTrace("t");
                log.LogInfo("i");
                log.LogWarning("w");
                log.LogError("e");
                log.LogException(new InvalidOperationException("x"));

                var dir = Path.GetDirectoryName(typeof(LogFile).Assembly.Location);
                var lines = File.ReadAllLines(Directory.GetFiles(dir, "* " + name + ".log").Single());
                // At Warning, the Trace and Info lines are dropped and the exception line is kept
                // with its type and message. The text before each line's first bracket is cut off
                // before the lines are compared.
                Assert.Equal(new[] { "[Warning]: w", "[Error]: e", "[Exception]: System.InvalidOperationException: x" },
                    lines.Select(l => l.Substring(l.IndexOf('[')).TrimEnd()).ToArray());
            }
            finally
            {
                Properties.Settings.Default["LogLevel"] = "Trace";
            }
        }
    }

    public class RetryCloseTests
    {
        /// <summary>
        /// Attempts counts the calls to CloseTargetDocument and hands the attempt number, starting
        /// at 1, to Close, so a script can give a different answer on each attempt.
        /// </summary>
        private class ScriptedCommand : BaseOfficeAppCommand
        {
            public int Attempts;
            public Func<int, bool> Close;
            public override OfficeApplicationEnum Application => OfficeApplicationEnum.Word;
            protected override bool CloseActiveDocument() => false;
            protected override bool CloseTargetDocument(string documentIdentifier) => Close(++Attempts);
        }

        [Fact]
        public void FalseResultsRetryWithoutPauseUpToRetriesPlusOne()
        {
            var command = new ScriptedCommand { Close = attempt => false };
            var watch = Stopwatch.StartNew();
            // With retries set to 3, results that are all false give 4 attempts, the first one
            // plus three retries. The elapsed bound shows that a false result is retried without a
            // pause.
            command.RetryCloseDocument("doc", 3);
            Assert.Equal(4, command.Attempts);
            Assert.True(watch.Elapsed < TimeSpan.FromSeconds(1));

            var none = new ScriptedCommand { Close = attempt => true };
            // A negative retry count makes no attempt at all, even though this script would
            // succeed.
            none.RetryCloseDocument("doc", -1);
            Assert.Equal(0, none.Attempts);
        }

        [Fact]
        public void AThrowPausesAndASuccessStops()
        {
            // Attempts 1 and 2 throw and attempt 3 succeeds, so the loop stops at 3 of the 11
            // attempts allowed. The throws add pauses that total at least two seconds.
            var command = new ScriptedCommand { Close = attempt => attempt < 3 ? throw new InvalidOperationException() : true };
            var watch = Stopwatch.StartNew();
            command.RetryCloseDocument("doc", 10);
            Assert.Equal(3, command.Attempts);
            Assert.True(watch.Elapsed >= TimeSpan.FromSeconds(2));
        }
    }
}
