' Exposes a fixed shared string through the read-only Test property on a DependencyObject
' subclass.
Imports System.Windows
Public Class AuftragDefaultData
    Inherits DependencyObject

    Private Shared m_Test As String = "blabla"
    Public Shared ReadOnly Property Test As String
        Get
            Return m_Test
        End Get
    End Property

End Class
