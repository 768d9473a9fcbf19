''' <summary>
''' Declares the enums for picking a schema collection and a database connection type. BBDDType puts
''' the engine in the tens digit and the provider in the units digit, so ORACLE_OLEDB = 21 gives 21
''' Mod 10 = 1 = OleDb; the MS-prefixed members are aliases sharing the same values.
''' </summary>
Public Enum DBObjectType
    MetaDataCollections
    DataSourceInformation
    DataTypes
    Restrictions
    ReservedWords
    Columns
    Indexes
    Procedures
    Tables
    Views
End Enum
Public Enum BBDDType
    None = 0
    MSSQL2K_ODBC = 10
    MSSQL2K_OLEDB = 11
    MSSQL2K_NET11 = 12
    ORACLE_ODBC = 20
    ORACLE_OLEDB = 21
    ORACLE_NET11 = 22
    ORACLE_ORACLECLIENT = 23
    ACCESS_ODBC = 30
    ACCESS_OLEDB = 31
    EXCEL_ODBC = 40
    EXCEL_OLEDB = 41
    TEXT_ODBC = 50
    TEXT_OLEDB = 51
    MSACCESS_ODBC = 30
    MSACCESS_OLEDB = 31
    MSEXCEL_ODBC = 40
    MSEXCEL_OLEDB = 41
    MSTEXT_ODBC = 50
    MSTEXT_OLEDB = 51
    ' Provider family, the last digit of each type (DBType Mod 10).
    OdbcAPI = 0
    OleDb = 1
    Sql_Oracle_Net = 2
    Files = 3
End Enum
