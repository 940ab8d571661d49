''' <summary>
''' Keeps a workbook and the name of its data sheet, and returns a new column set manager for them
''' each time GetColumnSetManager is read.
''' </summary>
Public Class ExcelBI
    Private mlstColumnSet As List(Of ColumnBase)
    Private mobjWB As Object
    Private mstrDataSheetName As String


    Public Sub New(theBook As Object, dataSheet As String)
        mobjWB = theBook
        mstrDataSheetName = dataSheet
    End Sub

    Public ReadOnly Property ColumnSet As List(Of ColumnBase)
        Get
            Return mlstColumnSet
        End Get
    End Property

    Public ReadOnly Property GetColumnSetManager As ColumnSetManager_OLD
        Get
            Return New ColumnSetManager_OLD(mobjWB, mstrDataSheetName)
        End Get
    End Property


End Class
