/*
 * Declares two key scopes, Users and LocalMachine, with no logic.
 */
namespace Encap4Pcta.Source.Comm
{
    public enum RegKeyTypeEnum
    {
        Users,
        LocalMachine
    }
}
