''' <summary>
''' Holds constants that pair a column index with a column name for TB_ARTIGOS and TB_FAMILIAS, read
''' as Definitions.Name without an instance; both use index 1 and "Codigo".
''' </summary>
Public Class Definitions
    ' ########################################## Backage TB_ARTIGOS ########################################## 
    Public Const TB_ARTIGOS_COLIDX_CODIGO As Integer = 1
    Public Const TB_ARTIGOS_COLNAM_CODIGO As String = "Codigo"

    ' ########################################## Backage TB_FAMILIAS ##########################################

    Public Const TB_FAMILIAS_COLIDX_CODIGO As Integer = 1
    Public Const TB_FAMILIA_COLNAM_CODIGO As String = "Codigo"

End Class
