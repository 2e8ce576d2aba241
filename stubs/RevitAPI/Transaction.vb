' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Namespace Autodesk.Revit.DB

    ''' <summary>A change to a document; rolling back takes back the elements added or deleted since Start.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly m_Doc As Document
        Private m_Before As Dictionary(Of Integer, Element)
        Private m_Status As TransactionStatus = TransactionStatus.Uninitialized

        Public Sub New(document As Document, name As String)
            m_Doc = document
            Me.Name = name
        End Sub

        Public Sub New(document As Document)
            Me.New(document, "")
        End Sub

        Public Property Name As String

        Public Function Start() As TransactionStatus
            If m_Status = TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has already been started.")
            m_Before = m_Doc.Snapshot()
            m_Status = TransactionStatus.Started
            Return m_Status
        End Function

        Public Function Start(name As String) As TransactionStatus
            Me.Name = name
            Return Start()
        End Function

        Public Function Commit() As TransactionStatus
            If m_Status <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            m_Status = TransactionStatus.Committed
            Return m_Status
        End Function

        Public Function RollBack() As TransactionStatus
            If m_Status <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            m_Doc.Restore(m_Before)
            m_Status = TransactionStatus.RolledBack
            Return m_Status
        End Function

        Public Function GetStatus() As TransactionStatus
            Return m_Status
        End Function

        Public Function HasStarted() As Boolean
            Return m_Status = TransactionStatus.Started
        End Function

        ''' <summary>A transaction still open is rolled back.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Status = TransactionStatus.Started Then RollBack()
        End Sub
    End Class

    ''' <summary>Groups transactions; rolling back takes back what they added or deleted.</summary>
    Public Class TransactionGroup
        Implements IDisposable
        Private ReadOnly m_Doc As Document
        Private m_Before As Dictionary(Of Integer, Element)
        Private m_Status As TransactionStatus = TransactionStatus.Uninitialized

        Public Sub New(document As Document)
            m_Doc = document
        End Sub

        Public Sub New(document As Document, name As String)
            Me.New(document)
            Me.Name = name
        End Sub

        Public Property Name As String = ""

        Public Function Start() As TransactionStatus
            If m_Status = TransactionStatus.Started Then Throw New InvalidOperationException("The group has already been started.")
            m_Before = m_Doc.Snapshot()
            m_Status = TransactionStatus.Started
            Return m_Status
        End Function

        Public Function Start(name As String) As TransactionStatus
            Me.Name = name
            Return Start()
        End Function

        Public Function Commit() As TransactionStatus
            If m_Status <> TransactionStatus.Started Then Throw New InvalidOperationException("The group has not been started.")
            m_Status = TransactionStatus.Committed
            Return m_Status
        End Function

        Public Function Assimilate() As TransactionStatus
            Return Commit()
        End Function

        Public Function RollBack() As TransactionStatus
            If m_Status <> TransactionStatus.Started Then Throw New InvalidOperationException("The group has not been started.")
            m_Doc.Restore(m_Before)
            m_Status = TransactionStatus.RolledBack
            Return m_Status
        End Function

        Public Function GetStatus() As TransactionStatus
            Return m_Status
        End Function

        Public Function HasStarted() As Boolean
            Return m_Status = TransactionStatus.Started
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Status = TransactionStatus.Started Then RollBack()
        End Sub
    End Class

End Namespace
