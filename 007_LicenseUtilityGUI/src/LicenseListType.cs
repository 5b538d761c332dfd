/*
 * Enumerations for license list kinds, license systems and activation key kinds; the activation
 * page uses CrazyKey to mean that no license manager recognized the key.
 */
using Welvidex.Protection.Managed;

namespace LicenseUtility.GUI
{
    public enum LicenseListType
    {
        Standard,
        NamedUser,
        CloudFloating
    };

    public enum LicenseSystem
    {
        Unknown,
        Cryptlex,
        Flex,
        Qlm,
        Nalpeiron
    };

    public enum ActivationKeyType
    {
        CrazyKey,
        CryptlexKey,
        FlexKey,
        QlmKey,
        NalpeironKey
    };
}
