' Stand-in for the host program's base of custom format handlers (EarthSoft.EDP), not the host's
' own code. It keeps each cell's set of error codes and sets the cell's error text from the
' handler's ErrorMessage, a warning marked as such.
Namespace EarthSoft.EDP

    Partial Public MustInherit Class EddCustomHandler
        Protected _Err As EddError
        Private ReadOnly _cellErrors As New Dictionary(Of DataRow, Dictionary(Of DataColumn, SortedSet(Of EddErrors)))

        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(ByVal value As EddError)
                _Err = value
            End Set
        End Property

        Public Overridable Sub AddDataHandlers(ByRef efd As EddFormatDefinition)
        End Sub

        ''' <summary>Words the host's own codes; any other code is answered with its number.</summary>
        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Select Case err
                Case EddErrors.NotInEnumeration
                    Return "The value is not in the list of valid values."
                Case EddErrors.NotInLookup
                    Return "The value has no match in the lookup values."
                Case EddErrors.Type66
                    Return "A value is required."
                Case 67
                    Return "Write the number in plain digits, without a letter."
            End Select
            Return String.Format("Error {0}", CInt(err))
        End Function

        Public Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            If CellCodes(row, column).Add(code) Then ShowErrors(row, column)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            If CellCodes(row, column).Remove(code) Then ShowErrors(row, column)
        End Sub

        Private Function CellCodes(ByVal row As DataRow, ByVal column As DataColumn) As SortedSet(Of EddErrors)
            If Not _cellErrors.ContainsKey(row) Then _cellErrors(row) = New Dictionary(Of DataColumn, SortedSet(Of EddErrors))
            If Not _cellErrors(row).ContainsKey(column) Then _cellErrors(row)(column) = New SortedSet(Of EddErrors)
            Return _cellErrors(row)(column)
        End Function

        Private Sub ShowErrors(ByVal row As DataRow, ByVal column As DataColumn)
            Dim messages = CellCodes(row, column).Select(Function(code) If(_Err IsNot Nothing AndAlso _Err.GetStatus(code) = EddError.ErrorStatus.Warning, "(warning) ", "") & ErrorMessage(code))
            row.SetColumnError(column, String.Join(Environment.NewLine, messages))
        End Sub

        ''' <summary>The date and time cells parsed with their columns' Format; MinValue when the date is empty or doesn't parse.</summary>
        Public Function GetDate(ByVal row As DataRow, ByVal dateColumn As String, ByVal timeColumn As String) As DateTime
            Dim datePattern As String = CType(row.Table.Columns(dateColumn), EddColumn).Format
            Dim timePattern As String = CType(row.Table.Columns(timeColumn), EddColumn).Format
            Dim culture = EarthSoft.Common.Resources.CurrentCulture
            Dim value As DateTime
            If DateTime.TryParseExact(row(dateColumn).ToString & " " & row(timeColumn).ToString, datePattern & " " & timePattern, culture, Globalization.DateTimeStyles.None, value) Then Return value
            If DateTime.TryParseExact(row(dateColumn).ToString, datePattern, culture, Globalization.DateTimeStyles.None, value) Then Return value
            Return DateTime.MinValue
        End Function

        Public Overridable Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        ''' <summary>The host's part: the value picked from the cell's list is committed.</summary>
        Public Overridable Sub Grid_AfterCellListCloseUp(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
            sender.EndEdit()
        End Sub

        Public Overridable Function RemapCode(ByVal sourceColumn As String, ByVal eddRow As DataRow, ByVal targetColumn As String, ByVal targetRow As DataRow) As String
            Return eddRow(sourceColumn).ToString
        End Function

        Public Overridable Function Open(ByVal filename As String, ByRef efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
            Return EarthSoft.EDP.IO.TextFile.LoadFile(filename, efd.GetTable(tablename))
        End Function

        Public Overridable Function OpenStream(ByVal filename As String, ByVal stream As Stream, ByRef efd As EddFormatDefinition) As Boolean
            Return False
        End Function
    End Class

    Public Class EddError
        Public Enum ErrorStatus
            Warning = 0
            [Error] = 1
        End Enum

        Private ReadOnly _status As New Dictionary(Of EddErrors, ErrorStatus)

        Public Sub SetStatus(ByVal code As EddErrors, ByVal status As ErrorStatus)
            _status(code) = status
        End Sub

        Friend Function GetStatus(ByVal code As EddErrors) As ErrorStatus
            Return If(_status.ContainsKey(code), _status(code), ErrorStatus.Error)
        End Function
    End Class

    Public Class CancelLoadException
        Inherits Exception
    End Class

    ''' <summary>Error codes; each member takes the number in its name.</summary>
    Public Enum EddErrors
        ERR_1 = 1 : Err01_RptLevel = 1
        ERR_2 = 2 : Err02_PCOD_ColAddress = 2
        ERR_3 = 3 : Err03_RecSampMiss = 3
        ERR_4 = 4 : Err04_TempMEAS_UNIT = 4
        ERR_5 = 5 : Err05_FutureDate = 5
        ERR_6 = 6 : Err06_RecvB4CollectT = 6 : ERR06 = 6
        ERR_7 = 7 : Err07_AnalStartB4Complete = 7
        ERR_8 = 8 : ERR08 = 8
        ERR_9 = 9 : ERR09 = 9
        ERR_10 = 10 : ERR10 = 10
        ERR_11 = 11 : ERR11 = 11
        ERR_12 = 12 : ERR12 = 12
        ERR_14 = 14 : ERR14 = 14
        ERR_15 = 15
        ERR_16 = 16 : ERR16 = 16
        ERR_17 = 17 : ERR17 = 17
        ERR_18 = 18 : Type18 = 18
        ERR_19 = 19 : ERR19 = 19
        ERR_20 = 20 : ERR20 = 20
        ERR_23 = 23 : Type23 = 23
        ERR_24 = 24 : Type24 = 24
        ERR_25 = 25 : Type25 = 25
        ERR_26 = 26 : Type26 = 26
        ERR_27 = 27 : Type27 = 27
        ERR_28 = 28 : Type28 = 28
        ERR_29 = 29 : Type29 = 29
        ERR_30 = 30 : Type30 = 30
        ERR_31 = 31 : Type31 = 31
        ERR_32 = 32 : Type32 = 32
        ERR_33 = 33 : Type33 = 33
        ERR_34 = 34
        ERR_35 = 35
        ERR_36 = 36
        ERR_37 = 37
        ERR_38 = 38
        ERR_39 = 39
        ERR_40 = 40
        ERR_41 = 41 : Type41 = 41
        ERR_42 = 42
        ERR_43 = 43
        ERR_44 = 44 : ERR44 = 44
        ERR_45 = 45 : ERR45 = 45
        ERR_46 = 46 : Type46 = 46
        ERR_47 = 47
        ERR_58 = 58
        ERR_59 = 59
        ERR_60 = 60
        ERR66 = 66 : Type66 = 66
        ERR_106 = 106
        ERR_107 = 107
        ERR_108 = 108
        ' the host's own checks
        NotInEnumeration = 201
        NotInLookup = 202
    End Enum

End Namespace
