/*
 * Register receives a text entry and an integer kind from the asynchronous senders.
 */
namespace Emailer
{
    public interface ILog
    {
       void Register(string data, int tipo);

    }
}
