''' <summary>
''' Lists three page-reload kinds as the integers 0, 5 and 10, which any comparison or cast sees.
''' </summary>
Public Enum EnumTipoRecargaPagina
    PrimeraVez = 0
    PostBack = 5
    RecargaEventoExterno = 10
End Enum
