''' <summary>
''' Codes are explicit and skip several numbers, so a new member needs an unused value.
''' </summary>
Public Enum DatabaseType

       DB_TYPE_UNKNOWN = 0
       DB_TYPE_SQLSERVER = 1
       DB_TYPE_MYSQL = 3
       DB_TYPE_ORACLE = 4
       DB_TYPE_DB2 = 8
       DB_TYPE_OTHER = 11
       DB_TYPE_POSTGRESQL = 12
       DB_TYPE_SQLCE = 13
       DB_TYPE_VERTICA = 14
       DB_TYPE_REDSHIFT = 15
       DB_TYPE_ISERIES = 16
       DB_TYPE_DATAHUB = 17
       DB_TYPE_1010DATA = 18
       DB_TYPE_OPENEDGE = 19

End Enum

   ''' <summary>
   ''' Enum supplying constants for the state of an existing universe or datasource connection with respect to inSync state.
   ''' </summary>
   ''' <remarks></remarks>
   Public Enum ConnectionStatusType
       CS_TYPE_INVALID = 1
       CS_TYPE_NOCONNECT = 2
       CS_TYPE_CONNECT = 3
   End Enum

   ''' <summary>
   ''' Enum supplying constants for the type of database connection.
   ''' </summary>
   ''' <remarks></remarks>
   Public Enum ConnectionType
       ''' <summary>
       ''' Numbering differs from DatabaseType. For example, SQL Server is 1 there but 9 here, so
       ''' do not cast one to the other.
       ''' </summary>
       CN_TYPE_OLEDB = 1
       CN_TYPE_ODBC = 2
       CN_TYPE_MYSQL = 3
       CN_TYPE_ADODB = 4
       CN_TYPE_JDBC = 5
       CN_TYPE_ORACLE = 6
       CN_TYPE_POSTGRESQL = 7
       CN_TYPE_DB2 = 8
       CN_TYPE_SQLSERVER = 9
       CN_TYPE_VERTICA = 11
       CN_TYPE_REDSHIFT = 12
       CN_TYPE_ISERIES = 13
       CN_TYPE_DATAHUB = 14
       CN_TYPE_1010DATA = 15
       CN_TYPE_OPENEDGE = 16
   End Enum

   ''' <summary>
   ''' Enum of the DataBase Object Types.
   ''' </summary>
   ''' <remarks></remarks>
   <Flags()> _
   Public Enum DataBaseObjectType
       ''' <summary>
       ''' Flags can be combined, for example TABLE Or VIEW = 3.
       ''' </summary>
       TABLE = 1
       VIEW = 2
       FUNC = 4
       SPROC = 8
   End Enum

<Flags()> _
Public Enum AGCategories
	''' <summary>
	''' Flags can be combined, for example Numeric Or Text = 3.
	''' </summary>
	Numeric = 1
	Text = 2
	DateTime = 4
       [Date] = 8
End Enum
