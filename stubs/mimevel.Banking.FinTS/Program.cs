// Stand-in for the FinTS helper program (not available): it reaches no bank and answers every
// request as "bank unreachable".
// Arguments as clFinTSSession passes them: file, trace file, certificate file, PIN, IBAN, BIC, currency.
using System;
using System.IO;

static class Program
{
    static int Main(string[] args)
    {
        string message = "FinTS: bank server not reachable" + (args.Length > 4 ? " (IBAN " + args[4] + ")" : "");
        if (args.Length > 1 && args[1].Length > 0)
            File.WriteAllText(args[1], DateTime.Now.ToString("s") + " " + message + Environment.NewLine);
        Console.Error.WriteLine(message);
        return 1;
    }
}
