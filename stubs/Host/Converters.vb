' Stand-in for the host's value converters (ISH.BLL, with the TORTERIO.BLL names inheriting them).
' The host turns keys into display texts from its database; with no database the stand-in hands
' each value through unchanged. LiegBearbeiterConverter answers an empty table of persons.
' BooleanNotConverter, Halbieren and MinusConverter need no data and give not, half and negative.
Imports System.Globalization
Imports System.Windows.Data

Namespace ISH.BLL

    ''' <summary>
    ''' Each converter derives from DataValueConverter, whose Convert and ConvertBack hand the value
    ''' back. ConvertBack therefore returns its input even in the classes whose Convert negates,
    ''' halves or builds a table. The data source given to a constructor is kept in m_ds, and none
    ''' of these converters reads it. The three TORTERIO.BLL classes declare only the constructor
    ''' that takes a data source, so they have no parameterless one.
    ''' </summary>
    Public Class DataConverterBase

        Protected m_ds As ISH.XMLStructure.ISHDataSource

        Public Sub New()
        End Sub

        Public Sub New(ds As ISH.XMLStructure.ISHDataSource)
            m_ds = ds
        End Sub

    End Class

    Public Class DataValueConverter
        Inherits DataConverterBase
        Implements IValueConverter

        Public Sub New()
        End Sub

        Public Sub New(ds As ISH.XMLStructure.ISHDataSource)
            MyBase.New(ds)
        End Sub

        Public Overridable Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value
        End Function

        Public Overridable Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return value
        End Function

    End Class

    Public Class PNRNameConverter
        Inherits DataValueConverter
        Public Sub New()
        End Sub
        Public Sub New(ds As ISH.XMLStructure.ISHDataSource)
            MyBase.New(ds)
        End Sub
    End Class

    Public Class RaumIDToStandortConverter
        Inherits DataValueConverter
        Public Property AddAddress As Boolean
        Public Sub New()
        End Sub
        Public Sub New(ds As ISH.XMLStructure.ISHDataSource)
            MyBase.New(ds)
        End Sub
    End Class

    Public Class KategorieConverter
        Inherits DataValueConverter
        Public Sub New()
        End Sub
        Public Sub New(ds As ISH.XMLStructure.ISHDataSource)
            MyBase.New(ds)
        End Sub
    End Class

    ''' <summary>The persons responsible for a site; always a table, here an empty one.</summary>
    Public Class LiegBearbeiterConverter
        Inherits DataValueConverter
        Public Overrides Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Return Tables.Create("PNR", "Name", "IsChecked:Boolean")
        End Function
    End Class

    Public Class BooleanNotConverter
        Inherits DataValueConverter
        Public Overrides Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Return Not CBool(value)
        End Function
    End Class

    Public Class Halbieren
        Inherits DataValueConverter
        Public Overrides Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Return CDbl(value) / 2
        End Function
    End Class

    Public Class MinusConverter
        Inherits DataValueConverter
        Public Overrides Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Return -CDbl(value)
        End Function
    End Class

    Public Class AuftragKommentarCountConverter : Inherits DataValueConverter : End Class
    Public Class AuftragKostensummeConverter : Inherits DataValueConverter : End Class
    Public Class AuftragStatusColorConverter : Inherits DataValueConverter : End Class
    Public Class AuftragToToolTipConverter : Inherits DataValueConverter : End Class
    Public Class BearbeiterConverter : Inherits DataValueConverter : End Class
    Public Class BereichConverter : Inherits DataValueConverter : End Class
    Public Class DateStringConverter : Inherits DataValueConverter : End Class
    Public Class DateToColorValueConverter : Inherits DataValueConverter : End Class
    Public Class DienststellenConverter : Inherits DataValueConverter : End Class
    Public Class EmailConverter : Inherits DataValueConverter : End Class
    Public Class FirmaConverter : Inherits DataValueConverter : End Class
    Public Class GenTypNameConverter : Inherits DataValueConverter : End Class
    Public Class KostenstellenConverter : Inherits DataValueConverter : End Class
    Public Class LiegConverter : Inherits DataValueConverter : End Class
    Public Class LocationToGoogleMapsLinkConverter : Inherits DataValueConverter : End Class
    Public Class ObjConverter : Inherits DataValueConverter : End Class
    Public Class PrioritaetConverter : Inherits DataValueConverter : End Class
    Public Class StatusImageConverter : Inherits DataValueConverter : End Class
    Public Class StatusTextConverter : Inherits DataValueConverter : End Class
    Public Class UIDNameConverter : Inherits DataValueConverter : End Class

End Namespace

Namespace TORTERIO.BLL

    Public Class PNRNameConverter
        Inherits Global.ISH.BLL.PNRNameConverter
        Public Sub New(ds As Global.ISH.XMLStructure.ISHDataSource)
            MyBase.New(ds)
        End Sub
    End Class

    Public Class RaumIDToStandortConverter
        Inherits Global.ISH.BLL.RaumIDToStandortConverter
        Public Sub New(ds As Global.ISH.XMLStructure.ISHDataSource)
            MyBase.New(ds)
        End Sub
    End Class

    Public Class KategorieConverter
        Inherits Global.ISH.BLL.KategorieConverter
        Public Sub New(ds As Global.ISH.XMLStructure.ISHDataSource)
            MyBase.New(ds)
        End Sub
    End Class

End Namespace
