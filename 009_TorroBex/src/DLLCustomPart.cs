using System.Security.Cryptography;

#if PRITANEX
namespace PritaNex
#else
namespace TorroBex
#endif
{
    public class DLLCustomPart
    {
        /// <summary>
        /// Entwicklungsstand dieses Programms.
        /// </summary>
        public enum DevelopmentStages
        {
            /// <summary>
            /// eRelease is 99, so it compares higher than every pre-release stage.
            /// </summary>
            eAlpha = 0,
            eBeta = 1,
            eReleaseCandidate = 2,
            eRelease = 99
        };

        public static DevelopmentStages DevelopmentStage = DevelopmentStages.eRelease;

        /// <summary>
        /// Holds only RSA public key material (modulus and exponent) in .NET XML form. There is no
        /// private part.
        /// </summary>
        private static readonly string _msPublicKey = @"<RSAKeyValue><Modulus>xuZgJRnPXsc2hkHAoovUT0GL3C479iOhoGqmp9H8CxvLx1Cwq0Jrhx8NY4RTIdccCuyqKWn2p9jLpu3Ae8dxZehkj+srSKtXm1MjBuRunrHZM7DVS6fEL152XlH4z2NfF7URSQXgl5z0keR/p+f1nEs5Ko/8HBote7b4HrRwHo0dsNT/2kFFgA6lXdH79wZA06rypp6Ckv3tcP5kesfqQ0pw/7ZMktS7jCsH2oUrfJp5UDnhf4phTxBWcyJSVngRUABW4XQd8ypzlSppHksgEiWuc/g0TdDegb708TZP+vuZmRoUolzX2d+Bp/aKdj6aFgeQr/kYOpVfg4h+I1PfL87YrOVlTEpj9Ny+JmubxqaVC0Bkh+/6zmugZkW0nN5VMiWtMjacurjurRzuyJppT2wixn4kJ90gwWOcAg4MzKkBgWssNdW1wlkLl/s3/VHtI7OIhBMvq6C9mVOboYDxZ/HiVr3xQP/CiOj5NswfvQzZqlOHEr0tyWB2oK+4u6sATfY/y3idZAM9HMgTtAcyu/JN3Oo5rcvjfm9HMTKJVwIZ1yvbtifEz7EAp+8u5pM6AABGBVSaVGA+yHDC6ZacTKxvx6rZvWWlfqwWgrQt/naRDf+AaClb1F/ClH8rDLOkuTp1C2CpA0VbvkLldp6N0x8MsXUCIsmMloGPAqXAQCk=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";

        public static readonly string AuditSuiteApplicationMasterKey = _msPublicKey;

    }
}
