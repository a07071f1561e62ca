' Declares Dbfunctions as an empty public class with no members.
Imports ErpCommon.Var
Imports System.Windows
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Class Dbfunctions

End Class
