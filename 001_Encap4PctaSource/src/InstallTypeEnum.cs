/*
 * Declares install kinds: two named kinds plus Null, nothing else.
 */
using Encap4Pcta.Source.Log;
using Microsoft.Win32;

namespace Encap4Pcta.Source
{
    public enum InstallTypeEnum
    {
        GstarCAD,
        GstarArch,
        Null
    }
}
