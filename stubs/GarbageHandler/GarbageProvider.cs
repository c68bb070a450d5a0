// Stand-in for the licence library (GARTENIA.Interop.Wrapper.GarbageHandler). It holds no licence:
// CreateGarbage always refuses, whatever UnLock was given.
namespace GARTENIA.Interop.Wrapper.GarbageHandler
{
    public enum GarbageError
    {
        ErrorNoError,
        ErrorUnknownError
    }

    public class GarbageProvider
    {
        public void UnLock(string key)
        {
        }

        public GarbageError CreateGarbage(int module, ref string value)
        {
            return GarbageError.ErrorUnknownError;
        }
    }
}
