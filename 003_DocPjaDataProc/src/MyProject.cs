using Microsoft.VisualBasic.ApplicationServices;
using Microsoft.VisualBasic.Devices;

namespace DocPjaDataProc.My
{
    /// <summary>
    /// The part of VB's My namespace the service uses: My.Computer (Registry) and My.Application (Info).
    /// </summary>
    internal static class MyProject
    {
        private static readonly ServerComputer m_Computer = new ServerComputer();
        private static readonly ApplicationBase m_Application = new ApplicationBase();

        internal static ServerComputer Computer
        {
            get
            {
                return m_Computer;
            }
        }

        internal static ApplicationBase Application
        {
            get
            {
                return m_Application;
            }
        }
    }
}
