Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' There is no COM here: CreateObject makes the class of the program whose ProgId attribute or full
''' name fits, searching the loaded assemblies and the assemblies beside the program. It stands in
''' the global namespace so that it is found before Microsoft.VisualBasic's CreateObject.
''' </summary>
Public Module ProgIdActivation
    Public Function CreateObject(ProgId As String, Optional ServerName As String = "") As Object
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim files = Directory.GetFiles(folder, "*.dll").Concat(Directory.GetFiles(folder, "*.exe"))
        Dim assemblies As New List(Of Assembly)(AppDomain.CurrentDomain.GetAssemblies())
        For Each file As String In files
            Try
                assemblies.Add(Assembly.LoadFrom(file))
            Catch ex As Exception
            End Try
        Next
        For Each candidate As Assembly In assemblies.Distinct()
            Dim types As Type()
            Try
                types = candidate.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            For Each t As Type In types
                Dim attribute = t.GetCustomAttribute(Of ProgIdAttribute)()
                If t.FullName = ProgId OrElse (attribute IsNot Nothing AndAlso attribute.Value = ProgId) Then Return Activator.CreateInstance(t)
            Next
        Next
        Throw New Exception("Cannot create ActiveX component " & ProgId & ".")
    End Function
End Module
