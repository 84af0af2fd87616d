' Stand-in for the CAD host: its start. "AutoCAD.exe <add-in dll> <drawing>" opens the drawing,
' loads the add-in and runs the commands read from standard input, one a line. With no drawing
' it only loads the add-in.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Public Module Host

    Public Sub Main(args As String())
        Application.Variables.Clear()
        Application.DocumentManager.MdiActiveDocument = Nothing
        If args.Length > 1 Then
            Dim drawing As String = IO.Path.GetFullPath(args(1))
            Application.Variables("DWGPREFIX") = IO.Path.GetDirectoryName(drawing) & IO.Path.DirectorySeparatorChar
            Application.Variables("DWGNAME") = IO.Path.GetFileName(drawing)
            Application.Variables("CVPORT") = 2
            Application.Variables("PERSPECTIVE") = 0
            Application.DocumentManager.MdiActiveDocument = New Document(drawing)
        End If

        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each t As Type In Assembly.LoadFrom(args(0)).GetExportedTypes()
            If GetType(IExtensionApplication).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then
                CType(Activator.CreateInstance(t), IExtensionApplication).Initialize()
            End If
            For Each m As MethodInfo In t.GetMethods()
                Dim cm As CommandMethodAttribute = m.GetCustomAttribute(Of CommandMethodAttribute)()
                If cm Is Nothing Then Continue For
                commands(cm.GlobalName) = m
                commands(cm.LocalizedName) = m
            Next
        Next
        If Application.DocumentManager.MdiActiveDocument Is Nothing Then Return
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        ' One instance of each command class serves all the commands of the document.
        Dim instances As New Dictionary(Of Type, Object)
        Do
            ed.WriteMessage(vbNewLine & "Command: ")
            Dim name As String = Console.ReadLine()
            If name Is Nothing Then Exit Do
            name = name.Trim()
            If name = "" Then Continue Do
            Dim m As MethodInfo = Nothing
            If Not commands.TryGetValue(name, m) Then
                ed.WriteMessage("Unknown command """ & name.ToUpperInvariant() & """.")
                Continue Do
            End If
            If Not m.IsStatic AndAlso Not instances.ContainsKey(m.DeclaringType) Then
                instances(m.DeclaringType) = Activator.CreateInstance(m.DeclaringType)
            End If
            Try
                m.Invoke(If(m.IsStatic, Nothing, instances(m.DeclaringType)), Nothing)
            Catch ex As TargetInvocationException
                ed.WriteMessage(vbNewLine & "Exception in " & name.ToUpperInvariant() & ": " & ex.InnerException.Message)
            End Try
        Loop
        ' Terminate is never called on the loaded add-ins; AutoCAD calls it on each extension
        ' application when it shuts down.
        ed.WriteMessage(vbNewLine)
    End Sub

End Module
