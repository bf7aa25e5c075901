/*
 * Log sink contract; when pReturn is true the text ends its line.
 */
namespace HandkeyClient
{
    public interface ILogger
    {
        void log(string pText, bool pReturn = true);
        void close();
    }
}
