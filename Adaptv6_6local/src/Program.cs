using System;
using System.Windows.Forms;

namespace Adaptv6_6local
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(My.MyProject.Forms.Adapt);
        }
    }
}

namespace Adaptv6_6local.My
{
    // The forms' default instances, served the way Visual Basic's My.Forms serves them:
    // created on first use, and again once disposed.
    internal static class MyProject
    {
        internal static class Forms
        {
            private static global::Adaptv6_6local.Adapt _adapt;

            public static global::Adaptv6_6local.Adapt Adapt
            {
                get
                {
                    if (_adapt == null || _adapt.IsDisposed)
                        _adapt = new global::Adaptv6_6local.Adapt();
                    return _adapt;
                }
            }
        }
    }
}
