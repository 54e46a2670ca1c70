' Stand-in for AutoCAD (not AutoCAD itself): the prompts of the command line. Each writes its
' message to standard output and reads one line of standard input as the answer, as a user types
' at AutoCAD's command line.
Namespace EditorInput
    Public Enum PromptStatus
        Cancel
        OK
    End Enum

    Public Class PromptOptions
        Public ReadOnly Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptDoubleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions

        Friend RejectMessage As String
        ' Each class allowed, with whether it must match exactly or its derived classes may pass.
        Friend ReadOnly AllowedClasses As New Dictionary(Of Type, Boolean)

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub

        ''' <summary>
        ''' This stub accepts the calls in either order, unlike AutoCAD, which throws from
        ''' AddAllowedClass when SetRejectMessage has not been called first.
        ''' </summary>
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            AllowedClasses(type) = exactMatch
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String
        Public Property ForceSubSelections As Boolean
        Public Property AllowDuplicates As Boolean
    End Class

    Public Class PromptDoubleResult
        Public Status As PromptStatus
        Public Value As Double
    End Class

    Public Class PromptEntityResult
        Public Status As PromptStatus
        Public ObjectId As ObjectId
    End Class

    Public Class PromptSelectionResult
        Public Status As PromptStatus
        Public Value As SelectionSet
    End Class

    Public Class SelectionSet
        Inherits List(Of SelectedObject)
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Friend ReadOnly Subentities As New List(Of SelectedSubObject)

        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub

        Public Function GetSubentities() As SelectedSubObject()
            Return Subentities.ToArray()
        End Function
    End Class

    Public Class SelectedSubObject
        Public ReadOnly Property FullSubentityPath As FullSubentityPath

        Friend Sub New(path As FullSubentityPath)
            FullSubentityPath = path
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        ' Writes the message and reads the answer: Nothing at the end of input.
        Friend Shared Function Ask(message As String) As String
            Console.Write(message & " ")
            Return Console.ReadLine()?.Trim()
        End Function

        ' The entity whose handle is typed, or Nothing where there is none or it is erased.
        Private Function Pick(handle As String) As Entity
            Dim number As Integer
            ' Handles here are decimal positions in the database's object list, unlike AutoCAD,
            ' whose handles are hexadecimal.
            If Not Integer.TryParse(handle, number) OrElse number < 1 OrElse number > db.Objects.Count Then Return Nothing
            Dim entity = TryCast(db.GetObject(New ObjectId(number)), Entity)
            Return If(entity Is Nothing OrElse entity.IsErased, Nothing, entity)
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Do
                Dim answer = Ask(options.Message)
                ' An empty line or the end of input gives Cancel here, while in AutoCAD Cancel
                ' comes from pressing Esc.
                If String.IsNullOrEmpty(answer) Then Return New PromptDoubleResult With {.Status = PromptStatus.Cancel}
                Dim value As Double
                If Double.TryParse(answer, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
                    Return New PromptDoubleResult With {.Status = PromptStatus.OK, .Value = value}
                End If
                Console.WriteLine("Requires numeric value.")
            Loop
        End Function

        ' The answer is a handle.
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim answer = Ask(options.Message)
                If String.IsNullOrEmpty(answer) Then Return New PromptEntityResult With {.Status = PromptStatus.Cancel}
                Dim entity = Pick(answer)
                If entity Is Nothing Then
                    Console.WriteLine("*Invalid selection*")
                ElseIf options.AllowedClasses.Count > 0 AndAlso Not options.AllowedClasses.Any(Function(c) If(c.Value, entity.GetType() Is c.Key, c.Key.IsInstanceOfType(entity))) Then
                    Console.Write(options.RejectMessage)
                Else
                    Return New PromptEntityResult With {.Status = PromptStatus.OK, .ObjectId = entity.ObjectId}
                End If
            Loop
        End Function

        ' The answer is words, each a whole object, HANDLE, or a sub-entity, HANDLE:face:N,
        ' HANDLE:edge:N or HANDLE:vertex:N; the picks are grouped per object.
        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Dim picked As New SelectionSet
            ' Only one line of answers is read, unlike AutoCAD, which keeps asking for more
            ' objects until an empty answer.
            For Each word In If(Ask(options.MessageForAdding), "").Split(" "c, StringSplitOptions.RemoveEmptyEntries)
                Dim parts = word.Split(":"c)
                Dim entity = Pick(parts(0))
                If entity Is Nothing Then Continue For
                Dim selected = picked.FirstOrDefault(Function(s) s.ObjectId = entity.ObjectId)
                If selected Is Nothing Then
                    selected = New SelectedObject(entity.ObjectId)
                    picked.Add(selected)
                End If
                ' Without ForceSubSelections a sub-entity picks its whole object.
                Dim type As SubentityType, index As Integer
                If options.ForceSubSelections AndAlso parts.Length = 3 AndAlso [Enum].TryParse(parts(1), True, type) AndAlso Integer.TryParse(parts(2), index) Then
                    Dim id As New SubentityId(type, index)
                    If options.AllowDuplicates OrElse Not selected.Subentities.Any(Function(s) s.FullSubentityPath.SubentId.Equals(id)) Then
                        selected.Subentities.Add(New SelectedSubObject(New FullSubentityPath(id)))
                    End If
                End If
            Next
            Return New PromptSelectionResult With {.Status = If(picked.Count > 0, PromptStatus.OK, PromptStatus.Cancel), .Value = picked}
        End Function
    End Class
End Namespace
