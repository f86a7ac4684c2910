/*
 * Runs the console program end to end: each test swaps the process-wide console streams, feeds a
 * scripted answer, invokes the entry point with one request and checks the captured text, so
 * parallel runs are disabled.
 */
using System;
using System.IO;
using System.Reflection;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TEFII_NET_TEST_INTERACTIVO.Tests
{
    // Runs the console's Main with the recorded sale terminal, answering its question as a user would.
    public class ProgramTests
    {
        private static string Run(string request, string answer)
        {
            // Set before Main runs so the program works against the named device.
            TEFII_NET.resource.TEFDrivers.getInstance().setAttribute("device", "device.DummyDevice");
            TextWriter console = Console.Out;
            StringWriter output = new StringWriter();
            Console.SetOut(output);
            // Each line of the answer satisfies one console read.
            Console.SetIn(new StringReader(answer));
            try
            {
                // Main takes a string array, so that array is the single element of the invoke
                // arguments.
                Assembly.Load("TEFIINETTESTINTERACTIVO").EntryPoint.Invoke(null, new object[] { new[] { request } });
            }
            finally
            {
                // Restored even when Main throws, so later output reaches the real console.
                Console.SetOut(console);
            }
            return output.ToString();
        }

        [Fact]
        public void AnswerSContinuesToTheApprovedSale()
        {
            string output = Run("01,10000,1379,001,D", "S\n");
            // Each response label is followed by a newline, then the comma-separated fields.
            Assert.Contains("PAN Response:" + Environment.NewLine + "00,4005580000034627   ,28", output);
            Assert.Contains("TRX Response:" + Environment.NewLine + "01,00,904879,000000010000,", output);
        }

        [Fact]
        public void AnswerNAbortsTheSale()
        {
            string output = Run("01,10000,1379,001,D", "N\n");
            Assert.Contains("Aborting transaction", output);
            Assert.DoesNotContain("TRX Response:", output);
        }
    }
}
