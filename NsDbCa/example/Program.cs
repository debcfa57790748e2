// Does the installer's part: Example <server> <catalog> <user> <password> [<version>]
// prints GetSoshDbVersion's answer and, given a version, patches the database and prints its answer.
using System;
using NsDbCa;

internal static class Program {
    private static void Main(string[] args) {
        Console.WriteLine(string.Join(" ", NsisMethods.GetSoshDbVersion(0, args[0], args[1], args[2], args[3])));
        if (args.Length > 4) {
            Console.WriteLine(string.Join(" ", NsisMethods.PatchSoshDb(0, args[0], args[1], args[2], args[3], args[4])));
        }
    }
}
