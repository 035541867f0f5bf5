' Stand-in for the outside CR library: only the members SULogic calls.
Imports System.ComponentModel

Namespace CR
    ''' <summary>Raises PropertyChanged for each value a subclass reports.</summary>
    Public Class ValidatingObject
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnValueChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub
    End Class

    Public Interface INameObject
        Property Name As String
        ReadOnly Property NameProperty As String
        ReadOnly Property Caption As String
    End Interface

    Public Class StringWrapper
        Public Property Value As String

        Public Shared Function CreateList(strings As List(Of String)) As List(Of StringWrapper)
            Return strings.Select(Function(s) New StringWrapper With {.Value = s}).ToList()
        End Function
    End Class

    ''' <summary>Date formats free of culture-dependent separators, so InvariantCulture reads them back.</summary>
    Public Class DateFMT
        Public Const ShortDate As String = "yyyy'-'MM'-'dd"
        Public Const LongDate As String = "yyyy'-'MM'-'dd HH':'mm':'ss"

        Public Shared Function GetLongDate(dt As Date) As String
            Return dt.ToString(LongDate, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
