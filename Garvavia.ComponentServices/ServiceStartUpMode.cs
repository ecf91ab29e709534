/*
 * Start types numbered as the registry's Start value stores them.
 */
namespace Garvavia.ComponentServices
{
    public enum ServiceStartUpMode
    {
        Boot = 0,
        System = 1,
        Automatic = 2,
        Manual = 3,
        Disabled = 4
    }
}
