''' <summary>
''' Two hemisphere values, with Northern stored as 0 and Southern as 1.
''' </summary>
Public Enum GeoMagHemispheres
    Northern = 0
    Southern = 1
End Enum
