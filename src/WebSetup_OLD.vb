' Declares an empty class with no members or behaviour of its own.
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.Management
Imports System.Web.Security.Membership
Imports System.DirectoryServices
Imports System.Security.AccessControl


Public Class WebSetup_OLD

End Class
