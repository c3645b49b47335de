' Declares private module-wide parser variables; with As New, each listed name gets its own new
' instance.
Namespace GeoData
Friend Module ParserVariableHolder
#Region "Define Global Variables"

    Private pvCRS_GDAL, pvCRS_OGR, pvCRS_otherformats As New ETParser64.ParserVariable()
    Private pvNA_VALUES_INT32, pvNA_VALUES_SINGLE As New ETParser64.ParserVariable()
    Private pvADVANCED_FMTOPT_COL As New ETParser64.ParserVariable()
#End Region

End Module
End Namespace
