Imports System.IO
Imports System.Xml.Serialization
Imports System.Text

Public Module Module1

    Private Const DEF_FLD As String = "Env" '環境設定フォルダー名
    Private Const DEF_FIL As String = "system.xml" '環境設定ファイル名

    ''' <summary>
    ''' Starts with the field defaults below and is replaced by a new instance when the file is
    ''' loaded.
    ''' </summary>
    Public EnvDt As New EnvData

    ''' <summary>
    ''' XmlSerializer stores these public fields as elements named after the fields. Renaming a
    ''' field makes files already saved lose that value. Fields missing from an older file keep the
    ''' defaults shown here.
    ''' </summary>
    Public Class EnvData
        Public X As Integer
        Public Y As Integer
        Public Printer As Integer
        Public Oroshi1 As String = "アルフレッサ"
        Public Oroshi2 As String = "京葉東和"
        Public Oroshi3 As String = "スズケン"
        Public Oroshi4 As String = "メディセオ"
        Public Oroshi5 As String = "東邦薬品"
        Public Oroshi6 As String = "アステム"
        Public Oroshi7 As String = "バイタルネット"
        Public Oroshi8 As String = "ケーエスケー"
        Public Oroshi9 As String = "中北薬品"
        Public Oroshi10 As String = "丹平中田"
        Public Oroshi11 As String = "モロオ"
        Public Oroshi12 As String = "山口東邦"
        Public Oroshi13 As String = "ENIF-Club"
        Public Oroshi14 As String = ""
        Public Oroshi15 As String = ""
        Public Oroshi16 As String = ""
        Public Oroshi17 As String = ""
        Public Oroshi18 As String = ""
        Public Oroshi19 As String = ""
        Public Oroshi20 As String = ""
        ''' <summary>
        ''' ENIF and BarLen are stored as strings, so any code that uses them must convert them
        ''' itself.
        ''' </summary>
        Public ENIF As String = "False"
        Public BarLen As String = "200"
    End Class

    ''' <summary>
    ''' In the shown code, the settings file is only written here, and only when it does not exist
    ''' yet.
    ''' </summary>
    Public Sub EnvInitialize()
        ReadEnv()
    End Sub

    '設定保存
    Private Sub SaveEnv()
        Dim sw As StreamWriter = Nothing
        Try
            Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory

            Dim xmlFile As String = baseDir & DEF_FLD & "\" & DEF_FIL

            If IO.Directory.Exists(baseDir & DEF_FLD) = False Then IO.Directory.CreateDirectory(baseDir & DEF_FLD) 'フォルダーがない場合は作る

            ' False overwrites the whole file. Shift_JIS must match ReadEnv and every other reader
            ' of the file, or the Japanese wholesaler names are read back wrongly.
            sw = New IO.StreamWriter(xmlFile, False, Encoding.GetEncoding("Shift_Jis"))

            Dim serializer As New XmlSerializer(GetType(EnvData))

            ' Closing in Finally releases the file even when serialization fails, but a partly
            ' written file can be left behind.
            serializer.Serialize(sw, EnvDt)

        Catch ex As Exception


        Finally
            If sw IsNot Nothing Then sw.Close()

        End Try
    End Sub

    '設定読込
    Private Sub ReadEnv()
        Dim sr As StreamReader = Nothing
        Try
            Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory

            Dim xmlFile As String = baseDir & DEF_FLD & "\" & DEF_FIL

            If File.Exists(xmlFile) Then
                sr = New StreamReader(xmlFile, Encoding.GetEncoding("Shift_Jis"))

                Dim serializer As New XmlSerializer(GetType(EnvData))

                ' Deserialize returns Object, so this assignment relies on an implicit conversion
                ' to EnvData.
                EnvDt = serializer.Deserialize(sr)

            Else
                ' Writes the current defaults so that the next start finds a file to load.
                SaveEnv()

            End If

        Catch ex As Exception


        Finally
            If sr IsNot Nothing Then sr.Close()

        End Try
    End Sub
End Module
