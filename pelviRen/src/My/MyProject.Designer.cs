namespace pelviRen.My
{

    // NOTE: This file is auto-generated; do not modify it directly.  To make changes,
    // or if you encounter build errors in this file, go to the Project Designer
    // (go to Project Properties or double-click the My Project node in
    // Solution Explorer), and make changes on the Application tab.
    //
    internal partial class MyApplication :
        global::Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
    {

        [global::System.Diagnostics.DebuggerStepThroughAttribute()]
        public MyApplication() :
            base(global::Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        {
            this.IsSingleInstance = false;
            this.EnableVisualStyles = true;
            this.SaveMySettingsOnExit = true;
            this.ShutdownStyle = global::Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses;
        }
    }

    internal partial class MyComputer :
        global::Microsoft.VisualBasic.Devices.Computer
    {
    }

    internal partial class MyProject
    {
        private static readonly ThreadSafeObjectProvider<MyComputer> m_ComputerObjectProvider = new ThreadSafeObjectProvider<MyComputer>();

        internal static MyComputer Computer
        {
            [global::System.Diagnostics.DebuggerHidden()]
            get { return m_ComputerObjectProvider.GetInstance(); }
        }

        private static readonly ThreadSafeObjectProvider<MyApplication> m_AppObjectProvider = new ThreadSafeObjectProvider<MyApplication>();

        internal static MyApplication Application
        {
            [global::System.Diagnostics.DebuggerHidden()]
            get { return m_AppObjectProvider.GetInstance(); }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "14.0.0.0")]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        internal class ThreadSafeObjectProvider<T>
            where T : new()
        {
            internal T GetInstance()
            {
                return InstanceProvider.Value;
            }
            [global::System.Diagnostics.DebuggerBrowsableAttribute(global::System.Diagnostics.DebuggerBrowsableState.Never)]
            private static readonly global::System.Threading.ThreadLocal<T> InstanceProvider = new global::System.Threading.ThreadLocal<T>(() => new T());
        }
    }
}
