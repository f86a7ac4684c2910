/*
 * Drives one card transaction from the console: the first argument becomes the request, the
 * transaction manager returns a PAN response that is printed, and the user's answer decides
 * whether that same manager continues or aborts.
 */
using System;

namespace TEFII_NET_TEST_INTERACTIVO
{
    class Program
    {
        static void Main(string[] args)
        {
            object request = args[0];
            TEFII_NET.trx.TEFTransactionManager trx = new TEFII_NET.trx.TEFTransactionManager();
            // request is passed by ref, so whatever getPAN leaves in it is what
            // continueTransaction receives later.
            object response = trx.getPAN(ref request);
            Console.WriteLine("********************************************************");
            Console.WriteLine("PAN Response:");
            Console.WriteLine(response);
            Console.WriteLine("********************************************************");
            Console.WriteLine("");
            Console.Write("Desea continuar con la transaccion ? (S / N) : ");
            string answer = Console.ReadLine();
            bool proceed;
            if (answer != null)
            {
                // Trimming and upper-casing make an answer such as " si " match "SI".
                answer = answer.Trim().ToUpper();
                // "S", "Y", "SI" and "YES" continue, in any case.
                proceed = "S".Equals(answer) || "Y".Equals(answer) || "SI".Equals(answer) || "YES".Equals(answer);
            }
            else
            {
                // ReadLine returns null at end of input, which counts as a refusal.
                proceed = false;
            }
            if (proceed)
            {
                response = trx.continueTransaction(ref request);
                Console.WriteLine("********************************************************");
                Console.WriteLine("TRX Response:");
                Console.WriteLine(response);
                Console.WriteLine("********************************************************");
            }
            else
            {
                // Any other answer, including an empty line or "N", aborts.
                trx.abortTransaction();
            }
        }
    }
}
