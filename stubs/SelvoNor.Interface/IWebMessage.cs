// Stand-in for the message host's contract (the host is not part of this repository): the
// interface a message handler implements and the outcome it returns for each message.
namespace SelvoNor.Interface
{
    public enum WebMessageReturn
    {
        SUCCESS,
        RETRY,
        FAIL
    }

    public interface IWebMessage
    {
        WebMessageReturn Process(string sMessageLabel, string sMessageBody, int iAppSpecific);
        void Release();
    }
}
