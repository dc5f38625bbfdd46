Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
