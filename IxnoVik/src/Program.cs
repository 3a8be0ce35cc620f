/*
 * Runs log collection with the command-line arguments, prints the innermost cause of any failure,
 * then waits for a key before the console closes.
 */
using System;
using IxnoVik;

namespace IxnoVik
{
    public class Program
    {
        public static void Main(string[] args)
        {
            try
            {
            LogCollector.Collect(args);
            }
            catch (Exception ex)
            {
                Console.WriteLine($"An error occurred while collecting logs: {ex.GetBaseException().Message}");
            }

            Console.Write("Press any key to close...");
            Console.ReadKey();
        }
    }
}
