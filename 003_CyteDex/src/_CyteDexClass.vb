''' <summary>
''' Interfaz COM de los reportes y lecturas de memoria que implementa CyteDexClass.ReporteMaYLecturaMf.vb.
''' </summary>
Public Interface _CyteDexClass
    ''' <summary>
    ''' Every method here returns 0 on success, as the tests expect. Dates are passed as yyyyMMdd
    ''' strings, and the filter is a bit mask of document types where 0 selects all types.
    ''' </summary>
    Function IniciarReporteMaRangoFechas(ByVal sFechaInicio As String, ByVal sFechaFin As String, ByVal usFiltroTransacciones As UInt16) As UInteger
    Function IniciarReporteMaRangoCierresZ(ByVal usNumeroInicio As UInt16, ByVal usNumeroFin As UInt16, ByVal usFiltroTransacciones As UInt16) As UInteger
    ''' <summary>
    ''' Each call returns the next record in the range opened by the last Iniciar call; a call past
    ''' the last record returns non-zero.
    ''' </summary>
    Function ObtenerDatosReporteMa() As UInteger
    Function FinalizarReporteMa() As UInteger
    Function IniciarLecturaMfRangoFechas(ByVal sFechaInicio As String, ByVal sFechaFin As String) As UInteger
    Function IniciarLecturaMfRangoCierresZ(ByVal usNumeroInicio As UInt16, ByVal usNumeroFin As UInt16) As UInteger
End Interface
