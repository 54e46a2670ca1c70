' Stand-in for AutoCAD (not AutoCAD itself): a subdivision mesh kept as plain vertices and faces,
' with a smoothing level, a crease per edge and a colour per face; nothing is smoothed.
Namespace DatabaseServices
    Public Class SubDMesh
        Inherits Entity

        Public Property Vertices As Point3d()
        ' Each face is its vertex indices, wound so that its normal points out of the mesh.
        Public Property Faces As Integer()()
        ' One value per edge, 0 for none; edges are numbered in the order in which walking the
        ' faces first meets them.
        Public Property Creases As Double()
        ' One per face, Nothing for none.
        Public Property FaceColors As Color()
        Public Property SmoothLevel As Integer

        ' Two poles and heightDivisions - 1 rings of axisDivisions vertices: triangles at the poles
        ' and quads between the rings.
        Public Sub SetSphere(radius As Double, axisDivisions As Integer, heightDivisions As Integer, smoothLevel As Integer)
            Dim points As New List(Of Point3d) From {New Point3d(0, 0, radius)}
            For ring = 1 To heightDivisions - 1
                Dim polar = Math.PI * ring / heightDivisions
                For k = 0 To axisDivisions - 1
                    Dim azimuth = 2 * Math.PI * k / axisDivisions
                    points.Add(New Point3d(radius * Math.Sin(polar) * Math.Cos(azimuth), radius * Math.Sin(polar) * Math.Sin(azimuth), radius * Math.Cos(polar)))
                Next
            Next
            points.Add(New Point3d(0, 0, -radius))
            ' Vertex k of ring r, with k taken round the ring.
            Dim v = Function(r As Integer, k As Integer) 1 + (r - 1) * axisDivisions + k Mod axisDivisions
            Dim last = heightDivisions - 1
            Dim faceArray As New List(Of Integer)
            For k = 0 To axisDivisions - 1
                faceArray.AddRange({3, 0, v(1, k), v(1, k + 1)})
                For r = 1 To last - 1
                    faceArray.AddRange({4, v(r, k), v(r + 1, k), v(r + 1, k + 1), v(r, k + 1)})
                Next
                faceArray.AddRange({3, v(last, k), points.Count - 1, v(last, k + 1)})
            Next
            SetSubDMesh(points.ToArray(), faceArray.ToArray(), smoothLevel)
        End Sub

        ' The face array holds each face as its vertex count followed by its vertex indices.
        Public Sub SetSubDMesh(vertexArray As Point3d(), faceArray As Integer(), smoothLevel As Integer)
            Vertices = vertexArray.ToArray()
            Dim faceList As New List(Of Integer())
            Dim i = 0
            While i < faceArray.Length
                faceList.Add(faceArray.Skip(i + 1).Take(faceArray(i)).ToArray())
                i += faceArray(i) + 1
            End While
            Faces = faceList.ToArray()
            Dim edges As New HashSet(Of (Integer, Integer))
            For Each face In Faces
                For k = 0 To face.Length - 1
                    Dim a = face(k), b = face((k + 1) Mod face.Length)
                    edges.Add((Math.Min(a, b), Math.Max(a, b)))
                Next
            Next
            Creases = New Double(edges.Count - 1) {}
            FaceColors = New Color(Faces.Length - 1) {}
            Me.SmoothLevel = smoothLevel
        End Sub

        ' A solid is a box here, so its mesh is the box's 8 corners and 6 quads, whatever the
        ' faceter data.
        Public Shared Function GetObjectMesh(solid As Solid3d, faceterData As MeshFaceterData) As MeshDataCollection
            Dim box = solid.Bounds
            ' Corner i has the box's least X, Y or Z where bit 0, 1 or 2 of i is 0, and its greatest
            ' where it is 1.
            Dim corners = Enumerable.Range(0, 8).Select(Function(i) New Point3d(If((i And 1) = 0, box.MinPoint.X, box.MaxPoint.X), If((i And 2) = 0, box.MinPoint.Y, box.MaxPoint.Y), If((i And 4) = 0, box.MinPoint.Z, box.MaxPoint.Z)))
            ' Bottom, top, front (least Y), back, left (least X), right.
            Return New MeshDataCollection(corners.ToArray(), {4, 0, 2, 3, 1, 4, 4, 5, 7, 6, 4, 0, 1, 5, 4, 4, 2, 6, 7, 3, 4, 0, 4, 6, 2, 4, 1, 3, 7, 5})
        End Function

        Public ReadOnly Property NumberOfFaces As Integer
            Get
                Return Faces.Length
            End Get
        End Property

        Public Sub SetCrease(subentPaths As FullSubentityPath(), creaseValue As Double)
            For Each path In subentPaths.Where(Function(p) p.SubentId.Type = SubentityType.Edge)
                Creases(path.SubentId.Index) = creaseValue
            Next
        End Sub

        ' The face's unit normal by Newell's method, pointing out as the face is wound.
        Public Function GetFacePlane(faceId As SubentityId) As Plane
            Dim face = Faces(faceId.Index)
            Dim x = 0.0, y = 0.0, z = 0.0
            For k = 0 To face.Length - 1
                Dim p = Vertices(face(k)), q = Vertices(face((k + 1) Mod face.Length))
                x += (p.Y - q.Y) * (p.Z + q.Z)
                y += (p.Z - q.Z) * (p.X + q.X)
                z += (p.X - q.X) * (p.Y + q.Y)
            Next
            Dim normal As New Vector3d(x, y, z)
            Return New Plane((1 / normal.Length) * normal)
        End Function

        ' Each vertex of the faces named moves once, however many of those faces it belongs to.
        Public Sub TransformSubentityPathsBy(subentPaths As FullSubentityPath(), transform As Matrix3d)
            For Each k In subentPaths.Where(Function(p) p.SubentId.Type = SubentityType.Face).SelectMany(Function(p) Faces(p.SubentId.Index)).Distinct()
                Vertices(k) = Vertices(k).TransformBy(transform)
            Next
        End Sub

        Public Sub SetSubentColor(subentId As SubentityId, color As Color)
            FaceColors(subentId.Index) = color
        End Sub

        Public Function ConvertToSolid(convertAsSmooth As Boolean, optimize As Boolean) As Solid3d
            Return New Solid3d(Bounds.MinPoint, Bounds.MaxPoint)
        End Function

        Public Overrides ReadOnly Property Bounds As Extents3d
            Get
                Return New Extents3d(Vertices)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Vertices = Vertices.Select(Function(p) p.TransformBy(transform)).ToArray()
        End Sub

        Friend Overrides Function Copy() As Entity
            Dim mesh As SubDMesh = MemberwiseClone()
            mesh.Vertices = Vertices.ToArray()
            mesh.Creases = Creases.ToArray()
            mesh.FaceColors = FaceColors.ToArray()
            Return mesh
        End Function
    End Class

    Public Class MeshDataCollection
        Public ReadOnly Property VertexArray As Point3d()
        Public ReadOnly Property FaceArray As Integer()

        Friend Sub New(vertexArray As Point3d(), faceArray As Integer())
            Me.VertexArray = vertexArray
            Me.FaceArray = faceArray
        End Sub
    End Class

    ' How finely a solid is faceted; the box mesh here does not depend on it.
    Public Class MeshFaceterData
        Public Sub New(maxEdgeLength As Double, maxNormalDeviation As Double, maxAspectRatio As Double, gridAspectRatio As Double, maxGrid As UShort, minUGrid As UShort, minVGrid As UShort, meshType As Short)
        End Sub
    End Class
End Namespace
