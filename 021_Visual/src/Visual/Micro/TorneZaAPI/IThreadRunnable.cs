/*
 * Defines a contract for objects whose work is started by one parameterless Run call.
 */
namespace Visual.Micro.TorneZaAPI
{
    public interface IThreadRunnable
    {
        void Run();
    }
}
