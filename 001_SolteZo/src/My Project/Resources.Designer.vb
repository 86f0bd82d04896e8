Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The message box icons, in their plainest form: the matching system icons.
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property info() As Global.System.Drawing.Icon
            Get
                Return Global.System.Drawing.SystemIcons.Information
            End Get
        End Property

        Friend ReadOnly Property question() As Global.System.Drawing.Icon
            Get
                Return Global.System.Drawing.SystemIcons.Question
            End Get
        End Property

        Friend ReadOnly Property exclamation() As Global.System.Drawing.Icon
            Get
                Return Global.System.Drawing.SystemIcons.Exclamation
            End Get
        End Property
    End Module
End Namespace
