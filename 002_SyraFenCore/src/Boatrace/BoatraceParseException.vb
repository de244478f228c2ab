' Declares an Exception subclass that carries only a message, with no extra data.
Namespace Boatrace

    '---------------------------------------------------------------------------
    '  BoatraceParseException  ― パース失敗時にスローする例外
    '---------------------------------------------------------------------------
    Public Class BoatraceParseException
        Inherits Exception

        ''' <summary>
        ''' This is the only constructor, so callers cannot attach an inner exception.
        ''' </summary>
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
