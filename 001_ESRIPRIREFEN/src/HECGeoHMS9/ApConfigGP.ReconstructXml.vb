Namespace HECGeoHMS9
Partial Public Class ApConfigGP

    ''' <summary>
    ''' The map views and locations written by SetArcHydroEnvironment are read from the document on
    ''' each request, so nothing held apart from it needs rebuilding. True when the map's work
    ''' manager holds a configuration document.
    ''' </summary>
    Private Shared Function reconstructXMLDocument() As Boolean
        Return Not apProgMgr Is Nothing AndAlso Not apProgMgr.pXMLMgr.DOMDoc.documentElement Is Nothing
    End Function

End Class
End Namespace
