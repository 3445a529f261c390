Namespace HECGeoHMS9

''' <summary>
''' Standard names of the tools' layers, parameters and fields.
''' </summary>
Public Class ApStandard
    Public Const C_LN_Subbasin As String = "Subbasin"
    Public Const C_in_LN_subbasin_features As String = "in_subbasin_features"
    Public Const C_out_LN_subbasin_features As String = "out_subbasin_features"
    Public Const C_out_LC_subbasin_features As String = "Output Subbasin Features"
    Public Const C_fld_NAME As String = "NAME"
    Public Const C_fld_HYDROID As String = "HYDROID"
End Class

End Namespace
