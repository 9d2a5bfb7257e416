Public Class ODBClib

    Private Const ODBC_ADD_DSN As Short = 1
    Private Const ODBC_CONFIG_DSN As Short = 2
    Private Const ODBC_REMOVE_DSN As Short = 3

    ''' <summary>
    ''' Only a return of 0 keeps the listing loop running.
    ''' </summary>
    Public Const SQL_SUCCESS As Integer = 0
    ''' <summary>
    ''' The first fetch-next call returns the first source, and each later call returns the next
    ''' one.
    ''' </summary>
    Public Const SQL_FETCH_NEXT As Integer = 1

    Public Declare Function SQLDataSources Lib "ODBC32.DLL" (ByVal henv As IntPtr, ByVal fDirection As Short, ByVal szDSN As String, ByVal cbDSNMax As Short, ByRef pcbDSN As Short, ByVal szDescription As String, ByVal cbDescriptionMax As Short, ByRef pcbDescription As Short) As Short
    Public Declare Function SQLAllocEnv Lib "ODBC32.DLL" (ByRef env As IntPtr) As Short
    Private Declare Function SQLConfigDataSource Lib "ODBCCP32.DLL" (ByVal hwndParent As Integer, ByVal fRequest As Integer, ByVal lpszDriver As String, ByVal lpszAttributes As String) As Integer

    Public Function CreerDSN(ByRef DriverODBC As String, ByRef Parametres As String) As Integer
    End Function


    Public Function ModifDSN(ByRef DriverODBC As String, ByRef Parametres As String) As Integer
    End Function


    Public Function SupprimerDSN(ByRef DriverODBC As String, ByRef Parametres As String) As Integer
    End Function

    '---------------------------------------------------------------------------------------------------------------

    Public Shared Sub ListeDSNdansComboBox(ByRef MaCombo As System.Windows.Forms.ComboBox, Optional ByRef FiltreDriver As String = "")

        ' Affiche la liste des sources de données ODBC dans une COMBO
        ' Cette fonction utilise les APIs Windows donc pas besoin d'ouvrir DAO ou ADO
        '
        ' http://support.microsoft.com/kb/q172569/

        Dim retcode As Short ' SQLDataSources call status
        Dim FuncOption As Short ' Tell call the fetch type
        Dim DSNDesc As Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString
        Dim DriverDesc As Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString
        Dim DSNDescLength As Short ' Num characters returned for the DSNDesc string
        Dim DriverDescLength As Short ' Num characters returned for the DriverDesc string
        Dim hEnv As IntPtr ' the ODBC environment handle
        Dim LeDsn As String
        Dim lePilote As String

        ' The calls below pass 1024 as the maximum size, which matches these buffers.
        DSNDesc = New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(1024)
        DriverDesc = New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(1024)

        ' Any failure, including a missing ODBC DLL, is skipped and the method goes on to the next
        ' statement, so the combo still ends with its placeholder.
        On Error Resume Next

        MaCombo.Items.Clear()
        ' Index 0 is always this placeholder, so callers read index 0 as "no data source".
        MaCombo.Items.Add("(Aucun)")

        ' -1 is SQL_ERROR; in that case only the placeholder is listed.
        If SQLAllocEnv(hEnv) <> -1 Then

            ' retcode starts at 0, so the loop runs at least once and stops on the first non-zero
            ' return, such as the end-of-list code after the last source.
            FuncOption = SQL_FETCH_NEXT

            ' This loop retorna todos as fontes de dados do ODBC exceto os DSNs ...
            Do While retcode = SQL_SUCCESS

                ' The buffers are blanked on each pass so that the tail of a longer earlier name
                ' does not survive.
                DSNDesc.Value = Space(1024) ' Allocate space for string
                DriverDesc.Value = Space(1024) ' Allocate space for string

                ' SQL_ERROR stays when the call itself fails, which ends the loop.
                retcode = -1
                retcode = SQLDataSources(hEnv, FuncOption, DSNDesc.Value, 1024, DSNDescLength, DriverDesc.Value, 1024, DriverDescLength) ' Get the first entry
                ' Lengths are in characters and exclude the terminator. For a DSN "Stock" the
                ' length is 5, so Left keeps "Stock" and drops the remaining 1019 blanks.
                LeDsn = Left(DSNDesc.Value, CInt(DSNDescLength)) 'Strip Null Terminator
                lePilote = Left(DriverDesc.Value, CInt(DriverDescLength)) 'Strip Null Terminator

                ' An empty or all-blank name is skipped. This includes the final call, which
                ' returns length 0.
                If LeDsn <> Space(CInt(DSNDescLength)) Then
                    If FiltreDriver <> "" Then
                        ' The filter is a substring test on the driver description and is
                        ' case-sensitive under the default binary comparison.
                        If InStr(lePilote, FiltreDriver) <> 0 Then MaCombo.Items.Add(LeDsn)
                    Else
                        MaCombo.Items.Add(LeDsn)
                        'Add the item to the list
                    End If
                End If

                ' Lets the UI handle pending messages between entries, so event handlers can run
                ' during the listing.
                System.Windows.Forms.Application.DoEvents()

            Loop

        End If

        ' Always selects the placeholder, even when sources were added.
        MaCombo.SelectedIndex = 0

    End Sub

End Class
