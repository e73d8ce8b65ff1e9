' Two EventArgs subclasses each carry one DocumentX, set once in the constructor and read-only
' afterwards, so handlers receive the document with the event.
Imports root.Controls.My_App

Namespace Controls.Incoming

    Public Class IncomingArchiveEditRequestedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Document As DocumentX

        Public Sub New(document As DocumentX)
            ' Assigns the auto-property's implicit backing field, because a ReadOnly property can
            ' be set only inside the constructor.
            Me._Document = document
        End Sub

    End Class

    Public Class IncomingArchivePrintRequestedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Document As DocumentX

        Public Sub New(document As DocumentX)
            Me._Document = document
        End Sub

    End Class

End Namespace
