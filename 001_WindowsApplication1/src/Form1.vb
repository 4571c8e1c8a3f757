Public Class Form1

    Dim miadir As String = ""


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        aprirgu.FileName = ""
        aprirgu.InitialDirectory = miadir

        If aprirgu.ShowDialog Then
            If aprirgu.FileName = "" Then
                Exit Sub
            End If
            Dim nomefile As String
            nomefile = aprirgu.FileName
            ' Mid is 1-based and LastIndexOf is 0-based, so the +2 starts just past the last
            ' backslash and keeps only the file name. For example, "C:\a\b.rgu" gives index 4, so
            ' it starts at 6 and yields "b.rgu".
            nomefile = Mid(nomefile, nomefile.LastIndexOf("\") + 2, nomefile.Length)
            TextBox1.Text = nomefile
        End If

    End Sub


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        miadir = Application.ExecutablePath
        ' The length is index+1, so the trailing backslash is kept. For example, "C:\app\x.exe"
        ' gives "C:\app\".
        miadir = Mid(miadir, 1, miadir.LastIndexOf("\") + 1)

    End Sub


    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If TextBox1.Text = "" OrElse aprirgu.FileName = "" Then
            Exit Sub
        End If


        'open stream reader to read rgu file
        Dim fpathrgu As String = aprirgu.FileName
        Dim mydatargu As New System.IO.StreamReader(fpathrgu)


        'open stream writer to save provxml file
        Dim mywriter As New System.IO.StreamWriter(fpathrgu + ".provxml", False)


        'scrittura intestazione xml

        mywriter.WriteLine("<wap-provisioningdoc>")
        mywriter.WriteLine("<!-- *** COMMENTO *** -->")

        Dim cComando As String
        Dim cdati, cgrezzo As String

        Dim cvirgv As String = """"
        mywriter.WriteLine("   <characteristic type=" + cvirgv + "Registry" + cvirgv + ">")

        Dim frasetrans As String = ""   'contiene il tag di apertura di translate se valorizzato
        Dim sezioneaperta As Boolean = False

        Dim chiaro As String = ""
        Dim tipoval As String
        Dim cvalore As String
        Dim numdword As Long

        'scansista string per string
        While mydatargu.Peek <> -1
            ' metto le letture in gnuno e togliamo gli spazi ad inizio e fine stringa
            cdati = mydatargu.ReadLine()
            ' Trimming lets an indented line still be classified by its first character. Blank
            ' lines and lines starting with any other character are skipped.
            cdati = Trim(cdati)
            'estraggo solo il primo carattere per vedere una componente le componenti
            cComando = Mid(cdati, 1, 1)

            'selezione caso 1
            Select Case cComando
                Case "[" 'Scrivo una riga di translate

                    'sostituzione opportune
                    cdati = cdati.Replace("HKEY_LOCAL_MACHINE", "HKLM")
                    cdati = cdati.Replace("HKEY_CURRENT_USER", "HKCU")
                    cdati = cdati.Replace("HKEY_CLASSES_ROOT", "HKCR")
                    cdati = cdati.Replace("[", "")
                    cdati = cdati.Replace("]", "")

                    frasetrans = ("<characteristic type=" + cvirgv + System.Security.SecurityElement.Escape(cdati) + cvirgv + " translation=" + cvirgv + "filesystem" + cvirgv + ">")
                    frasetrans = "      " + frasetrans

                    'chiudo sezione se sono alla prossima
                    If sezioneaperta = True Then
                        sezioneaperta = False
                        mywriter.WriteLine("      </characteristic>")
                    End If

                    mywriter.WriteLine(frasetrans)
                    sezioneaperta = True

                Case cvirgv 'sono all'inizio di variabili

                    'estraggo il nome del parametro
                    cgrezzo = Mid(cdati, 1, cdati.IndexOf("=") + 1)
                    ' e il valore
                    chiaro = cdati.Substring(cgrezzo.Length)

                    ' This drops the trailing "=" and then the quotes. For example,
                    ' "Name"=dword:10 gives the name Name and leaves dword:10 as the value.
                    cgrezzo = Mid(cgrezzo, 1, cgrezzo.Length - 1)
                    cgrezzo = cgrezzo.Replace(cvirgv, "")
                    tipoval = ""

                    'estarggo tipo del valore
                    cvalore = Mid(chiaro, 1, 1)

                    Select Case cvalore

                        Case cvirgv : tipoval = "string" : chiaro = chiaro.Replace(cvirgv, "")

                        Case "d"
                            tipoval = "integer"
                            chiaro = chiaro.Replace("dword:", "")
                            ' A dword value is hexadecimal. For example, "dword:0000001a" becomes
                            ' "&h0000001a" and is written as 26.
                            numdword = Val("&h" + chiaro)
                            chiaro = numdword

                        Case "h"
                            tipoval = "binary"

                            chiaro = chiaro.Replace("hex:", "")

                            ' A hex value that ends in a backslash continues on the next lines,
                            ' which are read here until one does not end in a backslash or the file ends.
                            While chiaro.EndsWith("\") AndAlso mydatargu.Peek <> -1


                                cdati = mydatargu.ReadLine()
                                cdati = Trim(cdati)

                                chiaro = chiaro + cdati

                            End While
                            chiaro = chiaro.Replace("\", "")

                        Case "m"
                            tipoval = "multiplestring"
                            chiaro = chiaro.Replace("multi_sz:", "")
                            chiaro = chiaro.Replace("&#xF000;", ",")
                    End Select
                    ' Doubled backslashes in the value are unescaped to a single one.
                    chiaro = chiaro.Replace("\\", "\")
                    frasetrans = ("<parm name=" + cvirgv + System.Security.SecurityElement.Escape(cgrezzo) + cvirgv + " datatype=" + cvirgv + tipoval + cvirgv + " value=" + cvirgv + System.Security.SecurityElement.Escape(chiaro) + cvirgv + "/>")
                    sezioneaperta = True
                    frasetrans = "         " + frasetrans
                    mywriter.WriteLine(frasetrans)

            End Select


        End While

        ' This closes the last section opened by a key line.
        If sezioneaperta Then
            mywriter.WriteLine("      </characteristic>")
        End If
        mywriter.WriteLine("   </characteristic>")
        mywriter.WriteLine("</wap-provisioningdoc>")

        mydatargu.Close()
        mywriter.Close()
        MsgBox("Translated!!!")
    End Sub


End Class
