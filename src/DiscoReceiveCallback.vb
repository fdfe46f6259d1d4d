' Declares a callback that takes one IAsyncResult, the same shape as AsyncCallback.
Option Strict On
Option Explicit On

Imports System
Imports System.Net.Sockets

Public Delegate Sub DiscoReceiveCallback(ByVal ar As IAsyncResult)
