Imports System.Windows
Public Delegate Sub ShowDelegate(Control As UIElement, Format As String, CalData As Double)

Public Class DisplayItem



    Public Name As System.Windows.UIElement
    Public ShowDelegate As calteza.ShowDelegate
    Public Format As String 'формат отображения, например строка для String.Format(Format, Value) или "t0" для формата времени Хч Ym

    Public Sub New(ByVal Name As UIElement, ByVal ShowDelegate As calteza.ShowDelegate, ByVal Format As String)
        Me.Name = Name
        Me.ShowDelegate = ShowDelegate
        Me.Format = Format
    End Sub


End Class
