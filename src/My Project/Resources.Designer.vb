Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The plug-in's resources, embedded from the Resources folder.</summary>
    Friend Module Resources

        ''' <summary>The plug-in's icon, shown on the invoice dialog.</summary>
        Friend ReadOnly Property PlugInIcon() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("Auftrag.Core.PlugInIcon.png"))
            End Get
        End Property

    End Module

End Namespace
