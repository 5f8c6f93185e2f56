' Stand-in for the Bing Maps WPF control (assembly Microsoft.Maps.MapControl.WPF), with only the
' members that Myfinds uses. It draws no map and fetches nothing: pins are kept as children of a
' plain Canvas, and the mode, centre and zoom level are only stored. Put the real control's
' assembly in its place for a real map.
Imports System.Windows.Controls

Namespace Microsoft.Maps.MapControl.WPF

    Public Class Map
        Inherits Canvas

        Public Property Mode As MapMode = New RoadMode()
        Public Property Center As New Location()
        Public Property ZoomLevel As Double
    End Class

    Public Class Location
        Public Property Latitude As Double
        Public Property Longitude As Double
    End Class

    Public Class Pushpin
        Inherits ContentControl

        Public Property Location As Location
    End Class

    Public MustInherit Class MapMode
    End Class

    Public Class AerialMode
        Inherits MapMode

        ' The labels flag only matters for drawn imagery, which the stand-in has none of.
        Public Sub New(labels As Boolean)
        End Sub
    End Class

    Public Class RoadMode
        Inherits MapMode
    End Class

End Namespace
