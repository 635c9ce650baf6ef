' Declares the events a CReader publishes (status changes, coming online or going offline, panel
' formatting, door forced or left open and their resets, FRX, fire alarm and panic) and its
' OfflineTimer field.
Option Strict On
Option Explicit On


Imports System.Data.SqlClient
Imports System.Threading
Imports System.Runtime.Serialization

Partial Public Class CReader
    Inherits CObject
    Implements ISerializable

    ''' <summary>
    ''' Only code inside CReader can raise these events, and RaiseEvent with no attached handler
    ''' does nothing, so a listener attached late misses earlier notifications.
    ''' </summary>
    Public Event ReaderStatusChanged As ReaderStatusChangedEventHandler
    Public Event ReaderComingOnline As ReaderComingOnlineEventHandler
    Public Event FormatMyPanel As FormatMyPanelEventHandler
    Public Event ReaderGoingOffline As ReaderGoingOfflineEventHandler
    Public Event DoorForcedOpen As DoorForcedOpenEventHandler
    Public Event DoorForcedOpenHasBeenReset As DoorForcedOpenHasBeenResetEventHandler
    Public Event DoorLeftOpen As DoorLeftOpenEventHandler
    Public Event DoorLeftOpenHasClosed As DoorLeftOpenHasClosedEventHandler
    Public Event FRXReceived As FRXReceivedEventHandler
    Public Event FireAlarmReceived As FireAlarmReceivedEventHandler
    Public Event PanicReceived As PanicReceivedEventHandler

    ''' <summary>
    ''' WithEvents moves any Handles-clause handlers to whichever RestartTimer instance is assigned
    ''' here, detaching them from the previous one.
    ''' </summary>
    Protected WithEvents OfflineTimer As RestartTimer

End Class
