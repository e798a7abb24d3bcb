/*
 * Runs both examples the same way. Encrypt stores the values it was given, and the tests show key
 * and data files appearing. A second instance starts empty and gets its values only from Decrypt,
 * so the printed line shows what was actually stored.
 */
using System;

namespace CryptographyExamplesInVB
{
    // Sets the five settings (from the five arguments, if given), encrypts them with each class, and
    // has a new instance decrypt and print them.
    static class Program
    {
        static void Main(string[] args)
        {
            // Any argument count other than exactly five, including none, falls back to the
            // built-in sample values.
            var values = args.Length == 5 ? args : new[] { "dbhost", "Sales", "report", "s3cret", "SQLOLEDB" };

            var asymmetric = new AsymmetricExample { Server = values[0], Database = values[1], User = values[2], Password = values[3], Provider = values[4] };
            asymmetric.Encrypt();
            // This instance has none of the values set above, so everything it prints must come
            // from what Encrypt stored.
            var asymmetricRead = new AsymmetricExample();
            asymmetricRead.Decrypt();
            Console.WriteLine("Asymmetric: {0}, {1}, {2}, {3}, {4}", asymmetricRead.Server, asymmetricRead.Database, asymmetricRead.User, asymmetricRead.Password, asymmetricRead.Provider);

            var symmetric = new SymmetricExample { Server = values[0], Database = values[1], User = values[2], Password = values[3], Provider = values[4] };
            symmetric.Encrypt();
            var symmetricRead = new SymmetricExample();
            symmetricRead.Decrypt();
            Console.WriteLine("Symmetric: {0}, {1}, {2}, {3}, {4}", symmetricRead.Server, symmetricRead.Database, symmetricRead.User, symmetricRead.Password, symmetricRead.Provider);
        }
    }
}
