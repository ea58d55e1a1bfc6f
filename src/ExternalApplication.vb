' Starts an external program to print the first operation row of a DataSet, passing the invoice or
' receipt number, the operation type, the quoted printer path and the copy count as command-line
' arguments. The caption for the program comes from a value name under a fixed HKLM registry key
' whose data equals the program path. Print needs the DataSet from the two-argument constructor.
Imports Microsoft.Win32
Imports Telbebex.Controls

Public Class ExternalApplication

    Public Structure ExternalExeDetails
        Public Caption As String
        Public Description As String
        Public Type As String
        Public FileName As String
    End Structure

    Private m_filePath As String
    Private m_dsSource As System.Data.DataSet



    ''' <summary>
    ''' Without a DataSet, Print throws on m_dsSource inside its Try and only reports the error.
    ''' </summary>
    Public Sub New(ByVal filePath As String)
        m_filePath = filePath
        m_dsSource = Nothing
    End Sub

    Public Sub New(ByVal filePath As String, ByVal sourceDataSet As System.Data.DataSet)
        m_filePath = filePath
        m_dsSource = sourceDataSet
    End Sub

    Public Sub Print(ByVal printerPath As String, ByVal copies As Integer)
        Try
            '#Args
            '1. Operation Number
            '2. Operation Type
            '3. Printer Path
            '4. Copies

            If m_dsSource.Tables.Contains("OperationHeader") Then

                Dim processInfo As New ProcessStartInfo
                Dim docNumber As String = String.Empty

                ' InvoiceNo is used when the column exists and is non-blank, otherwise ReceiptNo.
                ' Only row 0 is read, and an empty table throws into the Catch.
                If m_dsSource.Tables("OperationHeader").Columns.Contains("InvoiceNo") AndAlso m_dsSource.Tables("OperationHeader").Rows(0).Item("InvoiceNo").ToString.Trim <> String.Empty Then
                    docNumber = m_dsSource.Tables("OperationHeader").Rows(0).Item("InvoiceNo").ToString.Trim
                Else
                    docNumber = m_dsSource.Tables("OperationHeader").Rows(0).Item("ReceiptNo").ToString.Trim
                End If

                processInfo.FileName = m_filePath
                ' For number A12, type 3, printer P1 and 2 copies, the arguments become: A12 3
                ' "P1" 2.
                processInfo.Arguments = docNumber & " "
                processInfo.Arguments &= m_dsSource.Tables("OperationHeader").Rows(0).Item("OperType").ToString.Trim & " "
                processInfo.Arguments &= """" & printerPath & """ "
                processInfo.Arguments &= copies
                Process.Start(processInfo)
            End If
        Catch ex As Exception
            ErrorReport.ShowError(ex, "PrintCenter.ExternalApplication.Print(" & printerPath & ", " & copies & ")", "")
        End Try
    End Sub

    Public Function GetExternalExeDetails() As ExternalExeDetails
        Dim details As ExternalExeDetails
        details.Caption = GetExternalApplicationNameByPath()
        details.Type = String.Empty
        details.Description = String.Empty
        details.FileName = m_filePath
        Return details
    End Function

    ''' <summary>
    ''' Falls back to the path itself when the key is missing or no value matches. Otherwise the
    ''' first value name whose data equals the path exactly is returned.
    ''' </summary>
    Private Function GetExternalApplicationNameByPath() As String
        GetExternalApplicationNameByPath = m_filePath
        Dim keyApp As RegistryKey
        Dim applist() As String
        keyApp = Registry.LocalMachine.OpenSubKey("SOFTWARE\Telbebex\Warehouse Pro\Print Center", False)
        If Not keyApp Is Nothing Then
            applist = keyApp.GetValueNames
            For Each name As String In applist
                If keyApp.GetValue(name).ToString = m_filePath Then
                    GetExternalApplicationNameByPath = name
                    Exit For
                End If
            Next
            keyApp.Close()
        End If
    End Function
End Class
