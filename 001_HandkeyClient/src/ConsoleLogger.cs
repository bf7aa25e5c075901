/*
 * Writes log text to standard output, ending it with a newline when pReturn is true; close does
 * nothing.
 */
using System;

namespace HandkeyClient
{
    public class ConsoleLogger : ILogger
    {
        public void log(string pText, bool pReturn = true)
        {
            if (pReturn)
            {
                Console.Write(pText + "\n");
            }
            else
            {
                Console.Write(pText);
            }
        }

        public void close()
        {

        }
    }
}
