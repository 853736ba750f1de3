/*
 * Holds one MyApplication and one MyComputer, created when the class is first used, and returns
 * those same instances from the Application and Computer properties.
 */
namespace XMLOUTtoFEMAP.My {
    [global::System.CodeDom.Compiler.GeneratedCode("MyTemplate", "10.0.0.0")]
    [global::Microsoft.VisualBasic.HideModuleName()]
    internal static class MyProject {
        private static readonly MyApplication m_App = new MyApplication();
        private static readonly MyComputer m_Computer = new MyComputer();

        internal static MyApplication Application {
            get { return m_App; }
        }

        internal static MyComputer Computer {
            get { return m_Computer; }
        }
    }
}
