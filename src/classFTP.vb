' Uploads one local file to an FTP server in binary mode. The whole file is read into memory, the
' request gets the byte count and credentials, and the bytes are written to the request stream.
' The response is then fetched to complete the transfer. Any exception shows a warning naming the
' file and returns False.
Imports System.Net
Imports System.IO
Imports Modulos.classPrincipal

Public Class classFTP

    Public Function uploadArquivo(arg_Servidor_FTP As String, arg_Usuario As String, arg_Senha As String, arg_Path_Arquivo As String, arg_Nome_Arquivo As String) As Boolean
        Try
            Dim file As FileStream
            Dim reader As BinaryReader
            Dim bytearquivo As Byte()
            ' The name is appended to the server address, so with a plain name the file lands in
            ' the login's starting directory on the server.
            Dim ftpUri As New Uri("ftp://" & arg_Servidor_FTP & "/" & arg_Nome_Arquivo)
            Dim requestFtp As FtpWebRequest
            Dim streamArquivo As Stream
            Dim responseFtp As FtpWebResponse

            requestFtp = DirectCast(FtpWebRequest.Create(ftpUri), FtpWebRequest)
            requestFtp.Method = WebRequestMethods.Ftp.UploadFile
            requestFtp.UseBinary = True

            ' Read access only, so a read-only file or one that another process holds open for
            ' reading is sent as well.
            file = New FileStream(arg_Path_Arquivo, FileMode.Open, FileAccess.Read)
            reader = New BinaryReader(file)
            ' The file length is converted to Integer, so a file over Integer.MaxValue bytes
            ' raises an overflow that the Catch turns into False.
            bytearquivo = reader.ReadBytes(CType(file.Length, Integer))
            reader.Close()
            file.Close()

            requestFtp.ContentLength = bytearquivo.Length
            requestFtp.Credentials = New NetworkCredential(arg_Usuario, arg_Senha)

            'envia o arquivo para o servidor
            streamArquivo = requestFtp.GetRequestStream()
            streamArquivo.Write(bytearquivo, 0, bytearquivo.Length)
            streamArquivo.Close()

            'captura a resposta
            responseFtp = DirectCast(requestFtp.GetResponse, FtpWebResponse)
            responseFtp.Close()

            uploadArquivo = True

        Catch ex As Exception
            MsgBox("Arquivo " & arg_Nome_Arquivo & " não enviado!", MsgBoxStyle.Exclamation, "Atenção")
            uploadArquivo = False
        End Try
    End Function

End Class
