''' <summary>
''' Exception types for invalid column and group calculations, a column placed in both text and
''' value columns, a first worksheet that cannot support layout generation, and an unlicensed
''' workbook. Three pass the caller's message through unchanged, and two build their own message.
''' </summary>
Public Class ColumnCalculationInvalidException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class ColumnInReportLeftAndMeasureColumnsException
    Inherits Exception
    Public Sub New(columnName As String)
        ' The column name is placed in square brackets inside the message.
        MyBase.New("Column [" + columnName + "] is not allowed in both Text Columns and Columns")
    End Sub
End Class

Public Class FirstWorksheetNotValidException
    Inherits Exception
    Public Sub New()
        MyBase.New("The first worksheet in this workbook does not support report layout generation." + vbNewLine + vbNewLine + "It is meant to contain the data required for report layout generation." + vbNewLine + vbNewLine + "Please ensure that the first worksheet wasn't altered or moved.")
    End Sub
End Class

Public Class GroupCalculationInvalidException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class GenieWorkbookNotLicensedException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
