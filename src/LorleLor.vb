' Builds a mesh casing around a picked 3D solid, driven by the CreateCasing command. The solid is
' deep-cloned into the current space, offset outward, faceted into a SubDMesh, and the clone is
' then erased. The user creases chosen edges and bumps chosen faces out by random amounts, and
' faces get random colours. The mesh is then converted into a new solid, and both are shifted
' along X. Each step runs and commits its own transaction, and only the mesh ObjectId is passed
' between steps; AddSphere is a separate command that just adds a sphere mesh.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.GraphicsInterface

Public Class LorleLor
    <CommandMethod("AddSphere")> _
    Sub addSphere()

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        Using acTrans As Transaction = acDoc.TransactionManager.StartTransaction()
            ' Open the current space block table record for write
            Dim acCurSpaceBlockTableRec As BlockTableRecord
            ' The current space (model or paper) must be open for write, or AppendEntity below
            ' fails.
            acCurSpaceBlockTableRec = acTrans.GetObject(acCurDb.CurrentSpaceId, _
                                          OpenMode.ForWrite, False)

            Dim om As SubDMesh = New SubDMesh()
            ' Radius 20 centred at the origin, with 8 by 8 divisions and smoothing level 0.
            om.SetSphere(20, 8, 8, 0)
            ' Defaults such as layer and colour are taken from the current drawing settings before
            ' the mesh is added.
            om.SetDatabaseDefaults()
            acCurSpaceBlockTableRec.AppendEntity(om)
            ' Registering the new entity lets the transaction own it, so Commit makes it part of
            ' the drawing.
            acTrans.AddNewlyCreatedDBObject(om, True)
            acTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns False if the user cancels or picks nothing on the given mesh; the caller then stops
    ''' the whole casing sequence.
    ''' </summary>
    Private Function addCreases(ByVal meshId As ObjectId) As Boolean
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument

        ' Add some creases
        Dim SelOptions As PromptSelectionOptions
        SelOptions = New PromptSelectionOptions()
        ' Forces picks to return subentities (edges, faces, vertices) rather than only whole
        ' objects.
        SelOptions.ForceSubSelections = True
        SelOptions.AllowDuplicates = False
        SelOptions.MessageForAdding = "Select edges to crease:"
        Dim PromptSelResult As PromptSelectionResult = acDoc.Editor.GetSelection(SelOptions)
        If Not PromptSelResult.Status = PromptStatus.OK Then
            Return False
        End If
        Dim acSSet As SelectionSet = PromptSelResult.Value

        ' Find the mesh object in the selection 
        Dim meshSelection As SelectedObject = Nothing
        ' If the same mesh appears more than once, the last matching entry wins.
        For Each selection As SelectedObject In acSSet
            If selection.ObjectId = meshId Then
                meshSelection = selection
            End If
        Next
        If meshSelection Is Nothing Then
            Return False
        End If

        Dim sfList As New System.Collections.Generic.List(Of FullSubentityPath)
        Using acTrans As Transaction = acDoc.TransactionManager.StartTransaction()
            Dim mesh As SubDMesh = acTrans.GetObject(meshSelection.ObjectId, OpenMode.ForWrite, False)
            Dim subObjects() As SelectedSubObject = meshSelection.GetSubentities()
            ' Only edges are kept, so picked faces or vertices are silently ignored.
            For Each so As SelectedSubObject In meshSelection.GetSubentities()
                Dim fsp As FullSubentityPath = so.FullSubentityPath
                Dim subId As SubentityId = fsp.SubentId
                If subId.Type = SubentityType.Edge Then
                    sfList.Add(so.FullSubentityPath)
                End If
            Next
            ' A crease value of -1 marks the edges as always creased, so they stay sharp at any
            ' smoothing level.
            mesh.SetCrease(sfList.ToArray(), -1)
            acTrans.Commit()
        End Using
        Return True
    End Function

    Private Function extrudeFaces(ByVal meshId As ObjectId) As Boolean
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument

        ' Add pointy bumps on faces
        Dim optPD As New PromptDoubleOptions(vbLf & "Specify bump size as fraction of bounds:")
        ' The factor scales the bounding-box diagonal; no range check is applied.
        Dim prPD As PromptDoubleResult = acDoc.Editor.GetDouble(optPD)
        If Not prPD.Status = PromptStatus.OK Then
            Return False
        End If
        Dim factor As Double = prPD.Value

        Dim SelOptions As PromptSelectionOptions
        SelOptions = New PromptSelectionOptions()
        SelOptions.ForceSubSelections = True
        SelOptions.MessageForAdding = vbLf & "Select faces to bump:"
        Dim PromptSelResult As PromptSelectionResult = acDoc.Editor.GetSelection(SelOptions)
        If Not PromptSelResult.Status = PromptStatus.OK Then
            Return False
        End If
        Dim acSSet As SelectionSet = PromptSelResult.Value

        ' Find the mesh object in the selection 
        Dim meshSelection As SelectedObject = Nothing
        For Each selection As SelectedObject In acSSet
            If selection.ObjectId = meshId Then
                meshSelection = selection
            End If
        Next
        If meshSelection Is Nothing Then
            Return False
        End If

        Dim sfList As New System.Collections.Generic.List(Of FullSubentityPath)
        Using acTrans As Transaction = acDoc.TransactionManager.StartTransaction()
            Dim mesh As SubDMesh = acTrans.GetObject(meshSelection.ObjectId, OpenMode.ForWrite)
            Dim subObjects() As SelectedSubObject = meshSelection.GetSubentities()
            ' One generator is shared across the loop so that each face gets a different bump
            ' height.
            Dim r As New Random
            For Each so As SelectedSubObject In meshSelection.GetSubentities()
                Dim fsp As FullSubentityPath = so.FullSubentityPath
                Dim sid As SubentityId = fsp.SubentId
                If sid.Type = SubentityType.Face Then
                    ' TransformSubentityPathsBy takes an array, so each face is wrapped alone to
                    ' give it its own displacement.
                    Dim pfsp(0) As FullSubentityPath
                    pfsp(0) = so.FullSubentityPath
                    Dim p As Plane = mesh.GetFacePlane(pfsp(0).SubentId)
                    Dim normal As Vector3d = p.Normal
                    ' Bounds are re-read for every face, so earlier bumps that enlarge the mesh
                    ' raise the limit for later ones.
                    Dim extents As Extents3d = mesh.Bounds
                    Dim bounds As Vector3d = extents.MaxPoint - extents.MinPoint
                    ' Moves the face along its normal by a random amount in [0,
                    ' 0.5·factor·diagonal); for example, factor 0.1 and diagonal 200 give up to 10
                    ' units.
                    Dim tfm = Matrix3d.Displacement((r.NextDouble * 0.5 * factor * bounds.Length) * normal)
                    mesh.TransformSubentityPathsBy(pfsp, tfm)
                End If
            Next

            acTrans.Commit()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Gives every face of the mesh a random RGB colour; a mesh with no faces is left unchanged.
    ''' </summary>
    Private Sub colorFaces(ByVal meshId)

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument

        ' Set random face colors
        Using acTrans As Transaction = acDoc.TransactionManager.StartTransaction()
            Dim r As New Random()
            Dim mesh As SubDMesh = acTrans.GetObject(meshId, OpenMode.ForWrite, False)
            For faceIndex As Integer = 0 To mesh.NumberOfFaces - 1
                ' Face subentity ids are built straight from indices 0 to NumberOfFaces-1, rather
                ' than from a selection.
                Dim faceId As New SubentityId(SubentityType.Face, faceIndex)
                ' Three random bytes become the red, green and blue components.
                Dim col As Byte() = New Byte(2) {}
                r.NextBytes(col)
                Dim randomColour As Autodesk.AutoCAD.Colors.Color
                randomColour = Autodesk.AutoCAD.Colors.Color.FromRgb(col(0), col(1), col(2))
                mesh.SetSubentColor(faceId, randomColour)
            Next
            acTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns ObjectId.Null if the prompt is cancelled; otherwise it returns the id of the new
    ''' mesh, not of a solid.
    ''' </summary>
    Private Function cloneAndInflateSolid(ByVal solidId As ObjectId) As ObjectId

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Ask for the inflation (fraction of the bounds diagonal) and then offset the solid
        Dim optPD As New PromptDoubleOptions(vbLf & "Specify inflation as fraction of bounds:")
        Dim prPD As PromptDoubleResult = acDoc.Editor.GetDouble(optPD)
        If Not prPD.Status = PromptStatus.OK Then
            Return ObjectId.Null
        End If
        Dim factor As Double = prPD.Value
        Dim newObjId As ObjectId
        Using acTrans As Transaction = acDoc.TransactionManager.StartTransaction()

            Dim ids As New ObjectIdCollection
            Dim mapping As New IdMapping
            ids.Add(solidId)
            ' The original solid is left untouched; the mapping records original-to-clone ids, and
            ' the clone goes into the current space.
            acCurDb.DeepCloneObjects(ids, acCurDb.CurrentSpaceId, mapping, False)
            ' Lookup by the source id yields the pair whose Value is the clone's id.
            Dim clonedMapping As IdPair = mapping.Lookup(solidId)
            newObjId = clonedMapping.Value
            Dim solid As Solid3d = acTrans.GetObject(newObjId, OpenMode.ForWrite)

            Dim extents As Extents3d = solid.Bounds
            ' The diagonal length of the bounding box is the size measure used for both the offset
            ' and the faceting.
            Dim bounds As Vector3d = extents.MaxPoint - extents.MinPoint

            ' Inflate the solid by offsetting the bodies (one in this case)
            solid.OffsetBody(bounds.Length * factor)

            ' Mesh the entity
            Dim facetData As New MeshFaceterData(0.01 * bounds.Length, 0.6981317007977318, 2.0, 2.0, CType(15, UInt16), CType(5, UInt16), CType(5, UInt16), CType(0, Short))
            ' The first faceter parameter is 1% of the diagonal, so mesh detail scales with the
            ' inflated solid's size.
            Dim mdc As MeshDataCollection = SubDMesh.GetObjectMesh(solid, facetData)

            ' Create a mesh object
            Dim acMesh As SubDMesh = New SubDMesh()
            ' Builds the mesh from the faceted vertex and face arrays, with smoothing level 1.
            acMesh.SetSubDMesh(mdc.VertexArray, mdc.FaceArray, 1)
            acMesh.SetDatabaseDefaults()

            ' Add the new object to the DB and erase the solid
            Dim acCurSpaceBlockTableRec As BlockTableRecord = acTrans.GetObject(acCurDb.CurrentSpaceId, OpenMode.ForWrite)
            acCurSpaceBlockTableRec.AppendEntity(acMesh)
            acTrans.AddNewlyCreatedDBObject(acMesh, True)
            ' Only the inflated clone is erased; the user's original solid remains.
            solid.Erase()

            ' Update returned objectId (we return the meshId not solid ID)
            newObjId = acMesh.ObjectId
            ' The mesh id is read before Commit, which is valid because AppendEntity has already
            ' assigned it.
            acTrans.Commit()

        End Using
        Return newObjId
    End Function

    ''' <summary>
    ''' Adds a new solid built from the mesh and returns its id; the mesh itself stays in the
    ''' drawing.
    ''' </summary>
    Private Function convertToSolid(ByVal meshId As ObjectId) As ObjectId
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim returnVal As ObjectId
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim subdMesh As SubDMesh
            subdMesh = tr.GetObject(meshId, OpenMode.ForWrite)
            ' Both flags are set: the conversion uses the smoothed shape and optimizes the
            ' resulting faces.
            Dim solid As Solid3d = subdMesh.ConvertToSolid(True, True)
            Dim space As BlockTableRecord
            space = tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite, False)
            ' AppendEntity returns the new solid's id, which is kept as the result.
            returnVal = space.AppendEntity(solid)
            tr.AddNewlyCreatedDBObject(solid, True)
            tr.Commit()
        End Using
        Return returnVal
    End Function

    Private Sub translateEntity(ByVal objId As ObjectId, ByVal factor As Double)
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim e As Entity = tr.GetObject(objId, OpenMode.ForWrite)
            Dim extents As Extents3d = e.Bounds
            ' This point differs from MinPoint only in X, so the offset is purely along X.
            Dim pt As New Point3d(extents.MaxPoint.X, extents.MinPoint.Y, extents.MinPoint.Z)
            ' Offset equals factor times the entity's X width; for example, width 40 and factor
            ' 1.5 moves it 60 units along +X.
            Dim offset As Vector3d = factor * (pt - extents.MinPoint)
            Dim tf As Matrix3d = Matrix3d.Displacement(offset)
            e.TransformBy(tf)
            tr.Commit()
        End Using
    End Sub

    <CommandMethod("CreateCasing")> _
    Public Sub createCasing()

        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        ' Get the solid
        Dim peo As New PromptEntityOptions(vbCrLf & "Select Solid:")
        peo.SetRejectMessage(vbCrLf & "That's not a solid!" & vbCrLf)
        ' False means subclasses of Solid3d are also accepted.
        peo.AddAllowedClass(GetType(Solid3d), False)
        Dim per As PromptEntityResult = ed.GetEntity(peo)
        If Not per.Status = PromptStatus.OK Then
            Return
        End If

        ' Create the casing as a new mesh, first from clone and inflate
        Dim cloneMeshId As ObjectId = cloneAndInflateSolid(per.ObjectId)
        ' Null here means the inflation prompt was cancelled and nothing was created.
        If cloneMeshId = ObjectId.Null Then
            Return
        End If
        ' An early return here or below leaves the already committed mesh in the drawing in its
        ' partly decorated state.
        If Not addCreases(cloneMeshId) Then
            Return
        End If
        If Not extrudeFaces(cloneMeshId) Then
            Return
        End If

        ' Set face colors manually (not very reliable)
        colorFaces(cloneMeshId)

        ' Convert the cloned mesh to a solid for slicing
        Dim cloneSolidId As ObjectId = convertToSolid(cloneMeshId)

        ' Offset for slicing, then offset mesh for stitching
        translateEntity(cloneMeshId, 1.5)
        ' Each entity moves by a multiple of its own width: the mesh by 1.5 widths and the solid
        ' by 3, so the two end up apart from each other and from the original.
        translateEntity(cloneSolidId, 3.0)
    End Sub
End Class
