// Stand-in for the outside library dorvitecAEContentCreator (class LstCreator), which is not
// available here. It refuses: no legacy password is read and none is accepted, so legacy vendor
// keys stay locked, as they do when the library is missing.
using SignedStoreHandler;

namespace dorvitecAEContentCreator
{
    public static class LstCreator
    {
        /// <summary>
        /// Hash of the legacy password stored in the key list; none can be read here (null).
        /// </summary>
        public static string ReadLegacyPasswordHash(ItemStore poStore)
        {
            return null;
        }

        /// <summary>
        /// Checks a legacy password against its hash; always refused here.
        /// </summary>
        public static bool VerifyPassword(string psHash, string psPassword)
        {
            return false;
        }
    }
}
