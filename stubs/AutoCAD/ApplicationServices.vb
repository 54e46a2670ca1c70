' Stand-in for AutoCAD (not AutoCAD itself): the application with its active drawing, and the
' attribute that marks a plug-in's commands.
Namespace Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace ApplicationServices
    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentManager
    End Class

    Public Class DocumentManager
        ' Settable, so that the command line and the tests can start a new drawing.
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Editor As New Editor(Database)

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property
    End Class
End Namespace
