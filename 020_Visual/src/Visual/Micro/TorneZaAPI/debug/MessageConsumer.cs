/*
 * Minimal callback contract that receives one text message per call.
 */
namespace Visual.Micro.TorneZaAPI.debug
{
    public interface MessageConsumer
    {
        void message(string s);
    }
}
