' Stand-in for the extension modules of the maker's core library (GalmelioMais.Core).
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace GalmelioMais.Core.Extensions

    Public Module StringExt
        <Extension()>
        Public Function FormatWith(format As String, ParamArray args() As Object) As String
            Return String.Format(format, args)
        End Function

        <Extension()>
        Public Function NullOrEmpty(value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function

        <Extension()>
        Public Function NullOrWhiteSpace(value As String) As Boolean
            Return String.IsNullOrWhiteSpace(value)
        End Function

        ''' <summary>
        ''' The text converted to T (an enum by its number or name), or ifInvalid when the text is
        ''' empty or does not convert.
        ''' </summary>
        <Extension()>
        Public Function [As](Of T)(value As String, ifInvalid As T) As T
            If String.IsNullOrEmpty(value) Then Return ifInvalid
            Try
                If GetType(T).IsEnum Then
                    Dim number As Long
                    If Long.TryParse(value, number) Then Return CType([Enum].ToObject(GetType(T), number), T)
                    Return CType([Enum].Parse(GetType(T), value, True), T)
                End If
                Return CType(Convert.ChangeType(value, GetType(T), CultureInfo.InvariantCulture), T)
            Catch
                Return ifInvalid
            End Try
        End Function

        <Extension()>
        Public Function RemovePieces(value As String, pieces As IEnumerable(Of String)) As String
            For Each piece In pieces
                value = value.Replace(piece, "")
            Next
            Return value
        End Function

        ''' <summary>
        ''' Doubles single quotes, for use inside a SQL string literal.
        ''' </summary>
        <Extension()>
        Public Function EscapeToSql(value As String) As String
            Return value.Replace("'", "''")
        End Function
    End Module

    Public Module Dates
        <Extension()>
        Public Function To_yyyymmdd_ZeroPadded(value As Date) As String
            Return value.ToString("yyyyMMdd")
        End Function

        <Extension()>
        Public Function To_ddmmyyyy_ZeroPadded(value As Date) As String
            Return value.ToString("dd-MM-yyyy")
        End Function

        ''' <summary>
        ''' Day, month name, year and time in the invariant culture, so that CDate and IsDate read it
        ''' back to the same second whatever the culture.
        ''' </summary>
        <Extension()>
        Public Function To_ddmmyyyyhhmmss(value As Date) As String
            Return value.ToString("dd MMMM yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module

    Public Module Collections
        <Extension()>
        Public Function [Try](Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, ifMissing As TValue) As TValue
            Dim value As TValue = Nothing
            If dictionary.TryGetValue(key, value) Then Return value
            Return ifMissing
        End Function

        <Extension()>
        Public Function ToCsv(values As IEnumerable(Of String)) As String
            Return String.Join(",", values)
        End Function

        <Extension()>
        Public Function IsIn(Of T)(value As T, ParamArray values() As T) As Boolean
            Return values.Contains(value)
        End Function
    End Module

    Public Module Enums
        ''' <summary>
        ''' The Description attribute of the value, else its name.
        ''' </summary>
        <Extension()>
        Public Function GetDescription(value As [Enum]) As String
            Dim name = value.ToString()
            Dim field = value.GetType().GetField(name)
            If field Is Nothing Then Return name
            Dim attribute = CType(System.Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute)
            Return If(attribute Is Nothing, name, attribute.Description)
        End Function
    End Module

    Public Module Objects
        ''' <summary>
        ''' Disposes the object when it is IDisposable; errors are ignored.
        ''' </summary>
        <Extension()>
        Public Sub TryDispose(Of T)(value As T)
            Try
                Dim disposable = TryCast(value, IDisposable)
                If disposable IsNot Nothing Then disposable.Dispose()
            Catch
            End Try
        End Sub

        <Extension()>
        Public Function [Implements](type As Type, interfaceType As Type) As Boolean
            Return interfaceType.IsAssignableFrom(type)
        End Function
    End Module

End Namespace

Namespace GalmelioMais.Core.Extensions.Data

    Public Module DataRows
        ''' <summary>
        ''' The column's text; "" when the column is missing or NULL.
        ''' </summary>
        <Extension()>
        Public Function [Try](row As DataRow, column As String) As String
            Return [Try](Of String)(row, column, "")
        End Function

        ''' <summary>
        ''' The column's value converted to T; ifNull when the column is missing or NULL.
        ''' </summary>
        <Extension()>
        Public Function [Try](Of T)(row As DataRow, column As String, ifNull As T) As T
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return ifNull
            Return ConvertTo(row(column), ifNull)
        End Function

        <Extension()>
        Public Function ToTabSeparated(row As DataRow) As String
            Return String.Join(vbTab, row.ItemArray)
        End Function

        ''' <summary>
        ''' The first cell of the first row; ifNone when there is none or it is NULL.
        ''' </summary>
        <Extension()>
        Public Function FirstCell(Of T)(table As DataTable, ifNone As T) As T
            If table.Rows.Count = 0 OrElse table.Columns.Count = 0 OrElse table.Rows(0).IsNull(0) Then Return ifNone
            Return ConvertTo(table.Rows(0)(0), ifNone)
        End Function

        Private Function ConvertTo(Of T)(value As Object, ifInvalid As T) As T
            If TypeOf value Is T Then Return CType(value, T)
            If TypeOf value Is String Then Return StringExt.As(Of T)(CStr(value), ifInvalid)
            Try
                Return CType(Convert.ChangeType(value, GetType(T), CultureInfo.InvariantCulture), T)
            Catch
                Return ifInvalid
            End Try
        End Function
    End Module

End Namespace
