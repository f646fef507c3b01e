/*
 * Declares starting and stopping a communication library, where stopping takes a reason string.
 */
namespace QUALAVEX
{
    public interface ICommunicationLibraryManager
    {
        void InitCommunicationLibrary();

        void StopCommunicationLibrary(string reason);
    }
}
