' Stand-in for the outside library CADTeam.Common: the members that src/ calls, nothing more.
Namespace CADTeam.Common

    ''' <summary>The one instance of T, made on first use.</summary>
    Public NotInheritable Class Singleton(Of T As New)
        Private Shared ReadOnly _Instance As New Lazy(Of T)(Function() New T())

        Public Shared ReadOnly Property Instance() As T
            Get
                Return _Instance.Value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Localized text lookup. This stand-in holds no string table, so every key gives back the
    ''' default text the caller passes.
    ''' </summary>
    Public Class LRS
        Default Public ReadOnly Property Item(ByVal key As String, ByVal defaultText As String) As String
            Get
                Return defaultText
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A document version, given in integer form or as dotted text. The encoding: each dotted part
    ''' takes two decimal digits after the one before it, so "1.2.3" is 10203 and "4.15" is 415;
    ''' text without a dot is the integer itself ("23" is 23).
    ''' </summary>
    Public Class SmapVersion
        Private ReadOnly _Value As Integer

        Public Sub New(ByVal text As String)
            For Each part As String In text.Trim().Split("."c)
                _Value = _Value * 100 + Integer.Parse(part)
            Next
        End Sub

        Public Sub New(ByVal value As Integer)
            _Value = value
        End Sub

        Public Function ToInteger() As Integer
            Return _Value
        End Function
    End Class

End Namespace
