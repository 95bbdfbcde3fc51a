' The start: does the host's part for the plug-in. It writes the host's install key, loads every
' IPlugin from the PlugIns folder beside it, logs on and shows the host window (a stand-in, see
' stubs/). Arguments: the data file (sample.txt when none) and the language (US when none).
Imports Act.UI
Imports Microsoft.Win32

Module Program
    <STAThread>
    Sub Main(ByVal Args() As String)
        Dim Install As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Act\Install")
        Install.SetValue("Language", If(Args.Length > 1, Args(1), "US"))
        Install.SetValue("Product", "Act Premium")
        Install.SetValue("InstallPath", Application.StartupPath)
        Install.Close()

        Dim App As New ActApplication(If(Args.Length > 0, Args(0), Path.Combine(Application.StartupPath, "sample.txt")))
        Dim PlugIns As New List(Of IPlugin)
        For Each Library As String In Directory.GetFiles(Path.Combine(Application.StartupPath, "PlugIns"), "*.dll")
            For Each PlugInType As Type In Assembly.LoadFrom(Library).GetExportedTypes()
                If PlugInType.IsClass AndAlso GetType(IPlugin).IsAssignableFrom(PlugInType) Then PlugIns.Add(CType(Activator.CreateInstance(PlugInType), IPlugin))
            Next
        Next
        For Each PlugIn As IPlugin In PlugIns
            PlugIn.OnLoad(App)
        Next
        App.Logon()
        Application.Run(App)
        For Each PlugIn As IPlugin In PlugIns
            PlugIn.OnUnLoad()
        Next
    End Sub
End Module
