' Stand-in AutoCAD host: a console program that does AutoCAD's part for ObteVan and no more. It opens
' the drawing file it is given, loads ObteVan.dll from its own folder as NETLOAD does, and takes typed
' commands, one a line: the add-in's commands, QSAVE, PUBLISH, OPEN <drawing file> and QUIT.
Imports System.IO
Imports System.Reflection
Imports System.Security.Principal
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Module AcadHost
    Sub Main(args As String())
        ' As on a Windows desktop, so that the add-in's My.User.Name gives the logged-in user.
        AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal)
        Dim docs = Core.Application.DocumentManager
        docs.Open(args(0))

        Dim addin = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ObteVan.dll"))
        Dim app As IExtensionApplication = Activator.CreateInstance(addin.GetTypes().First(Function(t) GetType(IExtensionApplication).IsAssignableFrom(t)))
        app.Initialize()
        Dim commands = addin.GetTypes().SelectMany(Function(t) t.GetMethods()).
            Where(Function(m) m.IsDefined(GetType(CommandMethodAttribute))).
            ToDictionary(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute).GlobalName.ToUpper)

        Dim line = Console.ReadLine()
        Do Until line Is Nothing OrElse line.Trim.ToUpper = "QUIT"
            Dim words = line.Trim.Split(New Char() {" "c}, 2)
            Dim command = words(0).ToUpper
            If commands.ContainsKey(command) Then
                Dim method = commands(command)
                method.Invoke(If(method.DeclaringType.IsInstanceOfType(app), app, Activator.CreateInstance(method.DeclaringType)), Nothing)
            ElseIf command = "QSAVE" OrElse command = "PUBLISH" Then
                docs.MdiActiveDocument.Database.Save(command)
            ElseIf command = "OPEN" AndAlso words.Length > 1 Then
                docs.Open(words(1).Trim)
            ElseIf command <> "" Then
                Console.WriteLine("Unknown command")
            End If
            line = Console.ReadLine()
        Loop
        app.Terminate()
    End Sub
End Module
