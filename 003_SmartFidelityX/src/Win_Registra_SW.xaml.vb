' Registration window: it reads three six-character licence fields, checks the joined code and,
' when it is accepted, stores it in the application settings and closes. Saving reloads the
' settings first, writes them back with the new code, then signals the start window through its
' make_fine flag.
Imports System.IO
Imports System.Windows
Public Class RegistraWindow
    Public win_st As Win_Start2
#Region "Procedure Pulsantiera"
    'Eventi x pulsantiera
    'SAVE
    Private Sub btn_save_click()
        ' Settings are reloaded first so that Ini_Save below writes them back with Lic_Cod as set
        ' by Step5_Check.
        My.Application.Ini_Load()

        If Step5_Check() = True Then
            System.IO.File.Delete(Base.Path + "\interfid.xml")
            My.Application.Ini_Save()
            ' If setting the flag on the start window fails, for instance when none was assigned,
            ' the user is told instead to restart the program.
            Try
                win_st.make_fine = True
            Catch ex As Exception
                MsgBox("Il programma è stato registrato con successo, chiudere e riaprire il programma per rendere effettive le modifiche", MsgBoxStyle.Information, "Registrazione Avvenuta con successo")
            End Try

            Me.Close()
        End If
    End Sub
    Private Sub btn_cancel_click()
        Me.Close()
    End Sub
#End Region

#Region "Procedure Personalizzazione"

    Private Function Step5_Check() As Boolean
        If T_Lic1.Text.Length = 6 And T_Lic2.Text.Length = 6 And T_Lic3.Text.Length = 6 Then
            ' Fields are joined with hyphens and upper-cased, e.g. abc123, DEF456, ghi789 gives
            ' ABC123-DEF456-GHI789.
            Dim tmp As String = T_Lic1.Text.Trim & "-" & T_Lic2.Text.Trim & "-" & T_Lic3.Text.Trim
            tmp = tmp.ToUpper
            If Licenza.Check(tmp, False) = True Then
                My.Application.Lic_Cod = tmp
                Return True 'esci
            Else
                'La licenza non è stata riconosciuta
                T_Lic1.Tag = ("er")
                T_Lic2.Tag = ("er")
                T_Lic3.Tag = ("er")
                T_Lic1.Focus() : Return False
            End If
        Else
            'ci sono errori
            MessageBox.Show("La licenza inserita non è valida.", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Only fields of the wrong length get the er tag; the others are cleared.
            If T_Lic1.Text.Length <> 6 Then : T_Lic1.Tag = ("er") : Else : T_Lic1.Tag = ("") : End If
            If T_Lic2.Text.Length <> 6 Then : T_Lic2.Tag = ("er") : Else : T_Lic2.Tag = ("") : End If
            If T_Lic3.Text.Length <> 6 Then : T_Lic3.Tag = ("er") : Else : T_Lic3.Tag = ("") : End If
            T_Lic1.Focus() : Return False
        End If
    End Function

#End Region
    Private Sub Win_Registra_sw_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        L_Titolo.Content = ("Registra " + My.Application.Pers_Nome)
        Title = "Registra " + (My.Application.Pers_Nome)
    End Sub
End Class
