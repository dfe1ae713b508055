Imports System.Data.OleDb
Imports JRO
Imports ADOX
Imports ADODB

Public Class OLEDatabase

	' *************************************************************************************************
	' * Constants.                                                                                    *
	' *************************************************************************************************
	Private Const strPROVIDER As String = "Provider=Microsoft.Jet.OLEDB.4.0;"
	''' <summary>
	''' Fill, Update and every lookup use this one table name, so they must all match.
	''' </summary>
	Private Const strTABLENAME As String = "OLEDB_Table"

	' *************************************************************************************************
	' * Enumerated types.                                                                             *
	' *************************************************************************************************
	Public Enum DBVersion
		Access97 = 4
		Access2000 = 5
	End Enum

	' *************************************************************************************************
	' * Data types.                                                                                   *
	' *************************************************************************************************
	Public Structure DataStructure
		Public dDataAdapter As OleDbDataAdapter
		Public dDataSet As DataSet
		Public dFileName As String
		Public dSQL As String
	End Structure

	' *************************************************************************************************
	' * Private variables.                                                                            *
	' *************************************************************************************************
	Private Const mbCriticalStyle As MsgBoxStyle = MsgBoxStyle.Critical

	Private oData As DataStructure

	Private blError As Boolean

	Public ReadOnly Property ColumnCount() As Integer
		' *********************************************************************************************
		' * This function returns the number of columns in the result.                                *
		' *                                                                                           *
		' * Return Values:                                                                            *
		' *   0 or greater: Success!                                                                  *
		' *   -1          : Column count could not be obtained.                                       *
		' *********************************************************************************************
		Get
			Dim dTable As DataTable

			dTable = oData.dDataSet.Tables(strTABLENAME)
			' Tables() returns Nothing until a query has filled the table, so the result is -1
			' before any query.
			If dTable Is Nothing Then Return -1

			Return dTable.Columns.Count
		End Get
	End Property

	Public Function ColumnName(ByVal intColumn As Integer) As String
		' *********************************************************************************************
		' * This function returns the name of a specific column.                                      *
		' *                                                                                           *
		' * Parameters:                                                                               *
		' *   intColumn:    Column to retrieve the name for.                                          *
		' *                                                                                           *
		' * Return Values:                                                                            *
		' *   Column name        : Success!                                                           *
		' *   "" or Nothing      : Column name could not be obtained.                                 *
		' *********************************************************************************************
		Dim dTable As DataTable

		dTable = oData.dDataSet.Tables(strTABLENAME)
		If dTable Is Nothing Then Return ""

		' A negative index is not caught here and reaches Columns(), which throws.
		If intColumn <= (dTable.Columns.Count - 1) Then
			Return dTable.Columns(intColumn).ColumnName
		Else
			' Past the last column this gives Nothing, while a missing table gives "".
			Return Nothing
		End If
	End Function

	Public Sub Save()
		' *********************************************************************************************
		' * This routine will save the data in the memory table to the file.                          *
		' *********************************************************************************************
		Dim dStrings As String
		Dim dConnection As OleDbConnection
		Dim dInsert As DataSet
		Dim dDelete As DataSet
		Dim dUpdate As DataSet
		Dim dCommand As OleDbCommandBuilder

		' *** We only allow this operation for actual files.                                          *
		If oData.dFileName = "" Then
			blError = True
			Exit Sub
		Else
			dStrings = strPROVIDER & "Data Source=" & oData.dFileName & ";"
		End If

		' *** Connect to the database file.                                                           *
		dConnection = New OleDbConnection(dStrings)

		' *** Hold data as to the types of changed data that have been made.                          *
		dInsert = oData.dDataSet.GetChanges(DataRowState.Added)
		' Each GetChanges call returns Nothing when no row is in that state, so only the row kinds
		' that exist are sent below.
		dUpdate = oData.dDataSet.GetChanges(DataRowState.Modified)
		dDelete = oData.dDataSet.GetChanges(DataRowState.Deleted)

		Try
			' *** Open the connection.                                                                  *
			dConnection.Open()

			' *** Create a new command builder.                                                         *
			dCommand = New OleDbCommandBuilder(oData.dDataAdapter)

			' *** Set the data adapter SQL command to the currently executed command.                   *
			oData.dSQL = oData.dDataAdapter.SelectCommand.CommandText

			' *** Perform the INSERT if there are any rows added to the result table.                   *
			If Not dInsert Is Nothing Then oData.dDataAdapter.Update(dInsert, strTABLENAME)

			' *** Perform the UPDATE if there are any rows modified from the result table.              *
			If Not dUpdate Is Nothing Then oData.dDataAdapter.Update(dUpdate, strTABLENAME)

			' *** Perform the DELETE if there are any rows deleted from the result table.               *
			If Not dDelete Is Nothing Then oData.dDataAdapter.Update(dDelete, strTABLENAME)

			' *** The rows are written, so a later Save does not send them again.                     *
			oData.dDataSet.AcceptChanges()

			' *** Signal that the operation was completed successfully.                                 *
			blError = False
		Catch oErr As Exception
			' Errors are reported by a message box and blError, not rethrown, so callers get no
			' exception.
			MsgBox("Error: " & oErr.Message, mbCriticalStyle, "Error!")
			blError = True
			Exit Sub
		Finally
			' Finally runs even after Exit Sub in the Catch, so the connection is always closed.
			dConnection.Close()
		End Try
	End Sub

	Public Sub CompactDatabase(ByVal strNewFile As String, ByVal iVersion As DBVersion)
		' *********************************************************************************************
		' * This routine will compact the database file.                                              *
		' *                                                                                           *
		' * Parameters:                                                                               *
		' *   strNewFile:   Path and filename to new database we are creating.                        *
		' *   iVersion:     New database version.                                                     *
		' *********************************************************************************************
		Dim dJE As JetEngine
		Dim sProv As String
		Dim dNewP As String

		' *** Connect to the database engine.                                                         *
		dJE = New JetEngineClass()

		' *** If the user wishes to overwrite the currently connected database and update everything  *
		' * to the latest database version, the parameters passed to the compactdatabase function    *
		' * must specifically be s1 = s2. (VB is such a wonderful language... <G>)                    *
		sProv = strPROVIDER & "Data Source=" & oData.dFileName
		' CStr of the enum gives its number. For example, Access2000 gives "...;Jet OLEDB:Engine
		' Type=5".
		dNewP = strPROVIDER & "Data Source=" & strNewFile & ";Jet OLEDB:Engine Type=" & CStr(iVersion)

		' *** Compact the database to the new location.                                               *
		dJE.CompactDatabase(sProv, dNewP)
	End Sub

	Public Sub CreateDatabase(ByVal iVersion As DBVersion)
		' *********************************************************************************************
		' * This routine will create the current database file. Note that in order to prevent data    *
		' * corruption, the given filename will be overwritten if it already exists.                  *
		' *                                                                                           *
		' * Parameters:                                                                               *
		' *   iVersion:     New database version.                                                     *
		' *********************************************************************************************
		Dim dADOX As Catalog
		Dim dConnection As Connection
		Dim dCreate As String

		dADOX = New CatalogClass()
		dConnection = New ConnectionClass()

		' *** Create a new database.                                                                  *
		dCreate = strPROVIDER & "Data Source=" & oData.dFileName & ";Jet OLEDB:Engine Type=" & CStr(iVersion)
		dADOX.Create(dCreate)

		' *** Get the active connection and close it.                                                 *
		dConnection = dADOX.ActiveConnection
		dConnection.Close()

		dADOX = Nothing
	End Sub

	''' <summary>
	''' DataStructure is a value type, so Get returns a copy. Changing a field of that copy does not
	''' change this object, so assign the whole structure back. The adapter and DataSet inside are
	''' references and are shared with the caller.
	''' </summary>
	Public Property Data() As DataStructure
		' *********************************************************************************************
		' * This property holds the various variables used by the routines here.                      *
		' *********************************************************************************************
		Get
			Data = oData
		End Get
		Set(ByVal oInfo As DataStructure)
			' The incoming structure replaces every field. A structure with no DataSet makes the
			' later table lookups fail.
			oData = oInfo
		End Set
	End Property

	Private Function DB_Query() As Boolean
		' *********************************************************************************************
		' * If the user enters a simple SQL command other than SELECT (eg. DROP), we do not want to   *
		' * end the program with an error. This function allows one to trap for the errors and end   *
		' * the program without the annoying error message.                                           *
		' *                                                                                           *
		' * Return Values:                                                                            *
		' *   True:  This is an SQL query (SELECT).                                                   *
		' *   False: This is an SQL command (!SELECT).                                                *
		' *********************************************************************************************
		Dim iPos As Integer
		Dim strCommand As String

		' *** Perform a query of the SQL statement. If it's a query, we handle it as a query.         *
		blError = False

		' *** First, obtain the command by finding a space or the end of the string.                  *
		iPos = 1
		' The scan stops at the first space, tab or line break, or at the last character. For
		' "SELECT * FROM T" it stops at iPos 7, so Left(..., 6) gives "SELECT". One found only in the
		' last position counts as none.
		Do Until iPos >= Len(oData.dSQL) OrElse Char.IsWhiteSpace(oData.dSQL, iPos - 1)
			iPos = iPos + 1
		Loop

		' *** We were unable to obtain the SQL statement.                                             *
		If iPos >= Len(oData.dSQL) Then
			blError = True
			Return blError
		Else
			' *** Get the actual SQL statement.                                                       *
			strCommand = UCase(Left(oData.dSQL, iPos - 1))

			Select Case strCommand
				Case "ALTER"
					DB_Query = False
				Case "CREATE"
					DB_Query = False
				Case "DELETE"
					DB_Query = False
				Case "DROP"
					DB_Query = False
				Case "INSERT"
					DB_Query = False
				Case "SELECT"
					' Only a statement starting with SELECT is filled into the in-memory table.
					' Every other keyword, known or not, goes to ExecCommand.
					DB_Query = True
				Case "UPDATE"
					DB_Query = False
				Case Else
					DB_Query = False
			End Select
		End If
	End Function

	Private Sub ExecCommand()
		' *********************************************************************************************
		' * This function will execute SQL commands that cannot be processed by the ExecQuery func.   *
		' *********************************************************************************************
		Dim cmd As OleDbCommand
		Dim dStrings As String
		Dim dConnection As OleDbConnection

		blError = False
		dStrings = strPROVIDER & "Data Source=" & oData.dFileName & ";"
		dConnection = New OleDbConnection(dStrings)
		cmd = New OleDbCommand(oData.dSQL, dConnection)

		Try
			dConnection.Open()
			cmd.ExecuteNonQuery()
			blError = False
		Catch oErr As Exception
			MsgBox("Error: " & oErr.Message, mbCriticalStyle, "Error!")
			blError = True
			Exit Sub
		Finally
			dConnection.Close()
		End Try
	End Sub

	Private Sub ExecQuery()
		' *********************************************************************************************
		' * This function will execute SQL queries (using SELECT).                                    *
		' *********************************************************************************************
		Dim dStrings As String
		Dim dConnection As OleDbConnection

		' *** Check whether we have a filename.                                                       *
		If oData.dFileName = "" OrElse oData.dSQL = "" Then
			blError = True
			Exit Sub
		Else
			dStrings = strPROVIDER & "Data Source=" & oData.dFileName & ";"
		End If

		' *** Create a new connection object to the database file.                                    *
		dConnection = New OleDbConnection(dStrings)
		oData.dDataAdapter = New OleDbDataAdapter(oData.dSQL, dConnection)
		' Each query fills a new DataSet, so a DataSet handed out earlier keeps its rows.
		oData.dDataSet = New DataSet()

		Try
			' *** Open the database.                                                                  *
			dConnection.Open()
			' *** Set to add missing schema to the dataset.                                           *
			oData.dDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
			' *** Fill the dataset with the requested table.                                          *
			oData.dDataAdapter.Fill(oData.dDataSet, strTABLENAME)

			' *** We are successful!                                                                  *
			blError = False
		Catch oErr As Exception
			MsgBox("Error: " & oErr.Message, mbCriticalStyle, "Error!")
			blError = True
			Exit Sub
		Finally
			dConnection.Close()
		End Try
	End Sub

	Public Sub ExecSQL()
		' *********************************************************************************************
		' * This function performs a lookup into the database file.                                   *
		' *********************************************************************************************
		blError = False

		' *** Check whether we have a filename and SQL command.                                       *
		If oData.dFileName = "" OrElse oData.dSQL = "" Then
			blError = True
			Exit Sub
		End If

		' *** Perform a query of the SQL statement. If it's a query, we handle it as a query.         *
		If DB_Query() Then
			If blError Then Exit Sub
			Call ExecQuery()
		Else
			If blError Then Exit Sub
			Call ExecCommand()
		End If
	End Sub

	Public Property Filename() As String
		' *********************************************************************************************
		' * This property holds the name of the file to attach to.                                    *
		' *********************************************************************************************
		Get
			Filename = oData.dFileName
		End Get
		Set(ByVal Value As String)
			oData.dFileName = Value
		End Set
	End Property

	Public Sub New()
		' *********************************************************************************************
		' * Base class constructor.                                                                   *
		' *********************************************************************************************
		oData.dDataAdapter = New OleDbDataAdapter()
		' The DataSet is created here so that table lookups never run on Nothing, even before the
		' first query.
		oData.dDataSet = New DataSet()
		oData.dFileName = ""
		oData.dSQL = ""
		blError = False
	End Sub

	Public ReadOnly Property RecordCount() As Integer
		' *********************************************************************************************
		' * This function returns the number of records in the result.                                *
		' *                                                                                           *
		' * Return Values:                                                                            *
		' *   0 or greater: Success!                                                                  *
		' *   -1          : Record count could not be obtained.                                       *
		' *********************************************************************************************
		Get
			Dim dTable As DataTable

			dTable = oData.dDataSet.Tables(strTABLENAME)
			' The result is -1 before any query has filled the table. Deleted rows are still
			' counted until changes are accepted.
			If dTable Is Nothing Then Return -1

			Return dTable.Rows.Count
		End Get
	End Property

	Public Property SQL() As String
		' *********************************************************************************************
		' * This property holds the SQL data.                                                         *
		' *********************************************************************************************
		Get
			SQL = oData.dSQL
		End Get
		Set(ByVal Value As String)
			oData.dSQL = Value
		End Set
	End Property

	Default Public Property Value(ByVal intRowNum As Integer, ByVal strColName As String) As String
		' *********************************************************************************************
		' * This property returns the values contained in a row/column in the dataset.                *
		' *                                                                                           *
		' * Parameters:                                                                               *
		' *   intRowNum:       Row value to return.                                                   *
		' *   strColName:      Column name to return.                                                 *
		' *********************************************************************************************
		Get
			' There are no checks here. A missing table, a row out of range or an unknown column
			' name throws to the caller.
			Value = oData.dDataSet.Tables(strTABLENAME).Rows(intRowNum).Item(strColName).ToString()
		End Get
		Set(ByVal strNewValue As String)
			' The string is converted to the column's type, and a value that does not convert
			' throws. A changed row is marked Modified, so Save sends it as an UPDATE.
			oData.dDataSet.Tables(strTABLENAME).Rows(intRowNum).Item(strColName) = strNewValue
		End Set
	End Property
End Class
