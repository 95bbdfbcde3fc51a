Option Explicit On

Imports System.Xml
Imports Microsoft.VisualBasic

Public Class Licenser

    Private _ProductID As Integer
    Private _KeyFileName As String

    Private _Licensed As Boolean = False

    ' Kopie der lizenzdaten
    Private _KeyData As LicKeyData
    Public ReadOnly Property KeyData() As LicKeyData
        Get
            Return _KeyData
        End Get
    End Property

    ' Privates Datum (ab diesem Datum verfällt die Lizensierung)
    Private _TrialLimitDate As DateTime = New Date(1900, 1, 1)

    ''' <summary>
    ''' Informiert ob die Lizenz zeitlimitiert ist
    ''' </summary>
    Public ReadOnly Property IsTrialLimited() As Boolean
        Get
            Return _TrialLimitDate.Year <> 1900
        End Get
    End Property

    ''' <summary>
    ''' Gibt Auskunft ob die Lizensierung abgelaufen ist
    ''' </summary>
    Public ReadOnly Property IsTrialOver() As Boolean
        Get
            If IsTrialLimited Then
                ' Limite prüfen
                Return Now() >= _TrialLimitDate.AddDays(1)
            Else
                ' Kein Limit vorhanden
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Zeigt an ob Lizensiert oder lizensierung abgelaufen
    ''' </summary>
    Public Property Licensed() As Boolean
        Get
            If IsTrialLimited Then
                If (Not IsTrialOver) And _Licensed Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return _Licensed
            End If
        End Get
        Set(ByVal Value As Boolean)
            _Licensed = Value
        End Set
    End Property

    Public KeyNotValid As Boolean = False

    Public Sub New(ProductID As Integer)
        _ProductID = ProductID
        _KeyFileName = ""
        Validate()
    End Sub

    Public Sub New(ProductID As Integer, KeyFileName As String)
        _ProductID = ProductID
        _KeyFileName = KeyFileName
        Validate()
    End Sub

    ''' <summary>
    ''' Check licensefile
    ''' </summary>
    Private Sub Validate()
        ' Get KeyData
        Load(_KeyFileName)

        ' Timelimit
        Try
            If _KeyData.Name3.Trim.EndsWith("----time-limited----") Then
                Dim strDate As String = _KeyData.Name3.Trim.Replace("----time-limited----", "")
                ' Check date
                If strDate.Length = 10 Then
                    ' German format "dd.MM.yyyy"
                    _TrialLimitDate = New DateTime(CType(strDate.Substring(6, 4), Integer), CType(strDate.Substring(3, 2), Integer), CType(strDate.Substring(0, 2), Integer))
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Load the license data from xml file
    ''' </summary>
    Private Function Load(ByVal strFileName As String) As Boolean
        Dim blnOK As Boolean = True

        Dim xmldoc As New XmlDocument
        xmldoc.XmlResolver = Nothing
        Dim xmlnode As XmlNode
        Try
            xmldoc.Load(strFileName)
            For Each xmlnode In xmldoc.ChildNodes
                If xmlnode.NodeType = XmlNodeType.Element Then
                    If xmlnode.Name.Equals("license") Then
                        Dim i As XmlNode
                        ' get all child nodes
                        For Each i In xmlnode.ChildNodes
                            If i.NodeType = XmlNodeType.Element Then
                                If i.Name.Equals("name1") Then
                                    _KeyData.Name1 = i.InnerText
                                ElseIf i.Name.Equals("name2") Then
                                    _KeyData.Name2 = i.InnerText
                                ElseIf i.Name.Equals("name3") Then
                                    _KeyData.Name3 = i.InnerText
                                    _KeyData.OrgName3 = _KeyData.Name3
                                    If _KeyData.Name3.StartsWith("Full Demo until : ") Then
                                        _KeyData.Name3 = _KeyData.Name3.Replace("Full Demo until : ", "").Trim + "----time-limited----"
                                    End If
                                ElseIf i.Name.Equals("regkey") Then
                                    _KeyData.Key = i.InnerText
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            blnOK = False
        End Try
        ' Informationen aus Key extrahieren
        GetDataFromKey()
        ' Key validieren
        ValidateKey()
        Return blnOK
    End Function

    ''' <summary>
    ''' Diese Funktion vergleicht den Lizenz Key in der Lizenzdatei mit dem
    ''' aktuellen Lizenz Key (generiert aus den übrigen Lizenzdaten).
    ''' </summary>
    Private Sub ValidateKey()
        ' Set Default
        _Licensed = False
        Try
            If (_KeyData.ProductID = _ProductID) Then
                If (String.Compare(GetKeyFromData(), 0, _KeyData.Key, 0, 15, True) = 0) Then
                    _Licensed = True
                End If
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Den Lizenz Key aufgliedern und in verschiedene
    ''' andere Datenwerte konvertieren.
    ''' </summary>
    Private Sub GetDataFromKey()
        Dim hex As String

        ' Product
        Try
            hex = _KeyData.Key.Substring(5, 2)
            _KeyData.ProductID = Convert.ToInt32(hex, 16)
        Catch
            _KeyData.ProductID = 0
        End Try

        ' Licenses
        Try
            hex = _KeyData.Key.Substring(7, 2) + _KeyData.Key.Substring(10, 4)
            _KeyData.Licenses = Convert.ToInt32(hex, 16)
        Catch
            _KeyData.Licenses = 0
        End Try

        ' Serial
        _KeyData.Serial = _KeyData.Licenses Mod 100000
        _KeyData.Licenses \= 100000

        ' Version
        Try
            hex = _KeyData.Key.Substring(15, 4)
            _KeyData.VersionMajor = Convert.ToInt32(hex, 16)
        Catch
            _KeyData.VersionMajor = 0
        End Try

        _KeyData.VersionMinor = _KeyData.VersionMajor Mod 1000
        _KeyData.VersionMajor \= 1000
    End Sub

    ''' <summary>
    ''' Den Lizenz Key generieren
    ''' </summary>
    Private Function GetKeyFromData() As String
        Dim sn As Integer
        Dim vn As Integer

        sn = _KeyData.Licenses * (100000) + _KeyData.Serial
        vn = _KeyData.VersionMajor * (1000) + _KeyData.VersionMinor

        Dim sKey As String = CalcNameHash() + "-" + _KeyData.ProductID.ToString("X2") + sn.ToString("X6")
        sKey = sKey.Insert(9, "-")
        sKey &= "-" + vn.ToString("X4")
        Return sKey
    End Function

    ''' <summary>
    ''' Bestimmte Daten aus den Lizenzdaten werden
    ''' in einen Hexadezimal Code übersetzt, der
    ''' dann im Key verwendet wird.
    ''' </summary>
    Private Function CalcNameHash() As String
        Dim hash As Integer
        Dim i As Integer
        Dim p1 As Integer
        Dim p2 As Integer
        Dim s As String

        hash = _KeyData.ProductID Xor (_KeyData.Serial \ (_KeyData.Licenses + 10)) Xor ((_KeyData.VersionMajor * (1000) + _KeyData.VersionMinor) \ 10)

        s = _KeyData.Name1.PadRight(90, " "c)
        s = s.Insert(30, _KeyData.Name2)
        s = s.Insert(60, _KeyData.Name3)

        For i = 0 To 44
            p1 = Convert.ToInt32(s(2 * i))
            p2 = Convert.ToInt32(s(2 * i + 1))

            hash = hash Xor ((p1 And 255) * (p2 And 255))
        Next

        Return hash.ToString("X4")
    End Function

End Class
