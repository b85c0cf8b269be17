' Holds the text shown in the About window: version, license holder, organisation, UTC dates,
' grace end and status. The window fills every property before binding, and no change event is
' raised.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class AboutViewModel
    Implements INotifyPropertyChanged

    ' App info
    Public Property AppVersion As String
    Public Property LicenseUser As String
    Public Property LicenseOrganisation As String
    Public Property LicenseIssued As String
    Public Property LicenseExpires As String
    Public Property LicenseGrace As String
    Public Property LicenseStatus As String
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


End Class
