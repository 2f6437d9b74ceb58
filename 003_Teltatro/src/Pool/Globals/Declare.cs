/*
 * Declares the node kinds Panel, PanelRig and PingRig as a nested enum.
 */
namespace Teltatro.Pool.Globals
{
        public static class Declare
        {
            public enum NodeType
            {
                Panel, 
                PanelRig,
                PingRig
            }
        }
}
