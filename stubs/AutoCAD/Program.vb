' Stand-in for AutoCAD (not AutoCAD itself): the command line. It loads each plug-in named in its
' arguments, starts a new drawing, then runs the commands typed, the plug-ins' and its own BOX and
' LIST, until the end of input or QUIT.
Imports System.Reflection

Public Module Program
    Public Sub Main(args As String())
        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each path In args
            For Each type In Assembly.LoadFrom(IO.Path.GetFullPath(path)).GetTypes()
                For Each method In type.GetMethods()
                    Dim command = method.GetCustomAttribute(Of CommandMethodAttribute)()
                    If command IsNot Nothing Then commands(command.GlobalName) = method
                Next
            Next
        Next
        Dim document As New Document
        Application.DocumentManager.MdiActiveDocument = document
        ' A plug-in command runs on one instance of its class per drawing.
        Dim instances As New Dictionary(Of Type, Object)
        Do
            Dim name = Editor.Ask(vbLf & "Command:")
            If name Is Nothing Then Exit Do
            Dim method As MethodInfo = Nothing
            Select Case name.ToUpperInvariant()
                Case ""
                Case "QUIT"
                    Exit Do
                Case "BOX"
                    Box(document.Database)
                Case "LIST"
                    List(document.Database)
                Case Else
                    If commands.TryGetValue(name, method) Then
                        If Not instances.ContainsKey(method.DeclaringType) Then instances(method.DeclaringType) = Activator.CreateInstance(method.DeclaringType)
                        method.Invoke(instances(method.DeclaringType), Nothing)
                    Else
                        Console.WriteLine($"Unknown command ""{name}"".")
                    End If
            End Select
        Loop
    End Sub

    ' Asks for two corners, each as x,y,z, and adds the box between them; bad input asks again.
    Private Sub Box(db As Database)
        Dim corners As New List(Of Point3d)
        For Each message In {"Specify first corner:", "Specify other corner:"}
            Do
                Dim answer = Editor.Ask(message)
                If String.IsNullOrEmpty(answer) Then Return
                Dim parts = answer.Split(","c)
                Dim values(2) As Double
                If parts.Length = 3 AndAlso Enumerable.Range(0, 3).All(Function(i) Double.TryParse(parts(i), NumberStyles.Float, CultureInfo.InvariantCulture, values(i))) Then
                    corners.Add(New Point3d(values(0), values(1), values(2)))
                    Exit Do
                End If
                Console.WriteLine("Requires x,y,z.")
            Loop
        Next
        db.Add(New Solid3d(corners(0), corners(1)))
    End Sub

    ' One line per entity that is not erased: handle, type, bounds, and a mesh's faces, creased
    ' edges, coloured faces and smoothing level.
    Private Sub List(db As Database)
        For Each entity In db.Objects.OfType(Of Entity)().Where(Function(e) Not e.IsErased)
            Dim line = $"{entity.ObjectId}  {entity.GetType().Name}  ({entity.Bounds.MinPoint}) to ({entity.Bounds.MaxPoint})"
            Dim mesh = TryCast(entity, SubDMesh)
            If mesh IsNot Nothing Then
                line &= $"  faces {mesh.NumberOfFaces}, creased edges {mesh.Creases.Count(Function(c) c <> 0)}, coloured faces {mesh.FaceColors.Count(Function(c) c IsNot Nothing)}, smoothing level {mesh.SmoothLevel}"
            End If
            Console.WriteLine(line)
        Next
    End Sub
End Module
