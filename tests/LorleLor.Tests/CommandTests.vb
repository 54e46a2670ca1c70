Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Xunit

' The commands are typed at the stand-in's command line through Console.In, so every test stays in
' this one class, where xunit never runs two at once.
Public Class CommandTests
    ' Starts the command line with the plug-in, types the lines, and gives back what it printed.
    Private Shared Function RunCommandLine(ParamArray lines As String()) As String
        Dim output As New StringWriter
        Console.SetIn(New StringReader(String.Join(vbLf, lines)))
        Console.SetOut(output)
        Autodesk.AutoCAD.Program.Main({GetType(Global.LorleLor.LorleLor).Assembly.Location})
        Return output.ToString()
    End Function

    Private Shared Function Drawing() As List(Of DBObject)
        Return Application.DocumentManager.MdiActiveDocument.Database.Objects
    End Function

    <Fact>
    Sub AddSphereAddsASphereMeshEachTime()
        Dim output = RunCommandLine("AddSphere", "addsphere", "LIST")
        Dim sphere = "  SubDMesh  (-20,-20,-20) to (20,20,20)  faces 64, creased edges 0, coloured faces 0, smoothing level 0"
        Assert.Contains("2" & sphere, output)
        Assert.Contains("3" & sphere, output)
    End Sub

    ' A sphere (2) and a box (3), then CreateCasing on the box, with an inflation of a tenth.
    Private Shared ReadOnly CasingOfTheBox As String() = {"AddSphere", "BOX", "0,0,0", "40,20,10", "CreateCasing", "3", "0.1"}

    <Fact>
    Sub CreateCasingMakesACasingMeshAndSolidBesideTheBox()
        Dim output = RunCommandLine(CasingOfTheBox.Concat({"5:edge:0 5:edge:1 5:edge:2", "0.2", "5:face:0 5:face:3", "LIST"}).ToArray())
        Assert.Contains(vbLf & "3  Solid3d  (0,0,0) to (40,20,10)" & vbLf, output)
        Assert.DoesNotContain(vbLf & "4  ", output)
        Assert.Contains("faces 6, creased edges 3, coloured faces 6, smoothing level 1", output)

        ' The clone of the box, every side moved out by a tenth of its diagonal, is 4.
        Dim inflation = 0.1 * Math.Sqrt(40 ^ 2 + 20 ^ 2 + 10 ^ 2), width = 40 + 2 * inflation
        Dim mesh As SubDMesh = Drawing()(4), solid As Solid3d = Drawing()(5)
        Dim meshBounds = mesh.Bounds, size = meshBounds.MaxPoint - meshBounds.MinPoint
        Assert.Equal(-inflation + 1.5 * width, meshBounds.MinPoint.X, 6)
        Assert.Equal(width, size.X, 6)
        ' Bottom (face 0) and back (face 3) are bumped out along -Z and +Y, each by no more than
        ' half of 0.2 times the diagonal; the front and the top stay.
        Dim limit = 0.1 * size.Length
        Assert.InRange(-inflation - meshBounds.MinPoint.Z, Double.Epsilon, limit)
        Assert.InRange(meshBounds.MaxPoint.Y - (20 + inflation), Double.Epsilon, limit)
        Assert.Equal(-inflation, meshBounds.MinPoint.Y, 6)
        Assert.Equal(10 + inflation, meshBounds.MaxPoint.Z, 6)
        ' The solid has the mesh's size and stands 1.5 widths further along X.
        Assert.Equal(meshBounds.MinPoint.X + 1.5 * width, solid.Bounds.MinPoint.X, 6)
        Assert.Equal(size.Length, (solid.Bounds.MaxPoint - solid.Bounds.MinPoint).Length, 6)
    End Sub

    ' A mesh picked as the solid is refused and asked for again; an empty answer ends the command
    ' before the clone; edges picked on the box, not on the casing mesh, end it after mesh 5.
    <Theory>
    <InlineData("2||", "That's not a solid!", 3)>
    <InlineData("3|", "Specify inflation as fraction of bounds:", 3)>
    <InlineData("3|0.1|3:edge:0", "Select edges to crease:", 5)>
    Sub CreateCasingEndsAtACancelOrAPickOffTheMesh(answers As String, printed As String, objectCount As Integer)
        Dim output = RunCommandLine(CasingOfTheBox.Take(5).Concat(answers.Split("|"c)).ToArray())
        Assert.Contains(printed, output)
        Assert.Equal(objectCount, Drawing().Count)
    End Sub
End Class
