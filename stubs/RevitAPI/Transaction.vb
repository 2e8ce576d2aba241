' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Namespace Autodesk.Revit.DB

    ''' <summary>Shared by Transaction and TransactionGroup: disposing one still open takes back the elements added or deleted since Start.</summary>
    Public MustInherit Class TransactionBase
        Implements IDisposable
        Private ReadOnly m_Doc As Document
        Private m_Before As Dictionary(Of Integer, Element)
        Private m_Status As TransactionStatus = TransactionStatus.Uninitialized

        Friend Sub New(document As Document)
            m_Doc = document
        End Sub

        Public Property Name As String = ""

        Public Function Start() As TransactionStatus
            If m_Status = TransactionStatus.Started Then Throw New InvalidOperationException("Already started.")
            m_Before = m_Doc.Snapshot()
            m_Status = TransactionStatus.Started
            Return m_Status
        End Function

        Public Function Commit() As TransactionStatus
            If m_Status <> TransactionStatus.Started Then Throw New InvalidOperationException("Not started.")
            m_Status = TransactionStatus.Committed
            Return m_Status
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Status <> TransactionStatus.Started Then Return
            m_Doc.Restore(m_Before)
            m_Status = TransactionStatus.RolledBack
        End Sub
    End Class

    ''' <summary>A change to a document.</summary>
    Public Class Transaction
        Inherits TransactionBase

        Public Sub New(document As Document, name As String)
            MyBase.New(document)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>Groups transactions.</summary>
    Public Class TransactionGroup
        Inherits TransactionBase

        Public Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Public Overloads Function Start(name As String) As TransactionStatus
            Me.Name = name
            Return MyBase.Start()
        End Function
    End Class

End Namespace
