' Declares the value types that carry XBRL report data: an XBRLData holds entity and period
' settings, filing indicators and a list of tables, each table holding its dimension values and
' facts, while TableIndex and TableRange pair table names with worksheets and Excel ranges.
#If DEBUG And DEBUG_DELAY Then
Imports System.Threading   ' only for testing
#End If
Imports Microsoft.Office.Interop
Imports SymeVik.Utils.JSON_Object

Partial Module API_Functions

    Structure FilingIndicator
        Dim templateId As String
        Dim reported As String
    End Structure

    ''' <summary>
    ''' Structures copy by value, but a copy still points to the same Lists, so both copies share
    ''' one set of tables and indicators.
    ''' </summary>
    Structure XBRLData
        Public entryPoint As String
        Public tables As List(Of Table)
        Public entityId As String
        Public refPeriod As String
        Public baseCurrency As String
        Public decimalsInteger As String
        Public decimalsMonetary As String
        Public filingIndicators As List(Of FilingIndicator)
    End Structure

    Structure DimensionValue
        Public name As String
        Public label As String
        Public value As String
    End Structure

    Structure Table
        Public tableName As String
        Public dimensions As List(Of DimensionValue)
        Public items As List(Of Fact)
    End Structure

    Structure Fact
        Public rowHeader As String
        Public rowId As Long
        Public columnHeader As String
        Public columnId As Long
        Public value As String
        Public concept As String
        Public context As String
        Public dimensionname As String
    End Structure

    Structure TableIndex
        Public tableName As String
        Public wsName As String
    End Structure


    ''' <summary>
    ''' Holds references to Excel ranges, not copies of their cell values.
    ''' </summary>
    Structure TableRange
        Public rowRange As Excel.Range
        Public columnRange As Excel.Range
        Public valueRange As Excel.Range
    End Structure


End Module
