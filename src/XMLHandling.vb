' Parses an XML string into a shared Stammdaten instance and checks that its key sections carry
' their identifying numbers, logging each failure. Load builds an XmlDocument, hands it to
' Stammdaten.fill, then tests the sections in a fixed order, clearing a section's Has flag when
' its number is empty. Two IsValid overloads stream a file or a string through a validating
' reader. ValidationCallback clears the shared _validationSuccess flag on each reported error, so
' the result relies on that flag being reset before reading starts.
Imports System.Xml.Schema
Imports System.Xml
Imports System.IO

Module XMLHandling

#Region "Declarations"

    ''' <summary>
    ''' Shared by IsValid and ValidationCallback: set to True before each read and set to False by
    ''' the callback when an error is reported.
    ''' </summary>
    Private _validationSuccess As Boolean
    ''' <summary>
    ''' Gets a new instance on each Load before filling, so it stays set even when Load returns
    ''' False.
    ''' </summary>
    Public Stamm1 As Stammdaten

#End Region

#Region "Public"
    Public Function Load(ByVal strData As String) As Boolean

        Dim ret As Boolean = True

        Try

            If ret = True Then

                Dim xmlDocument As New XmlDocument

                ' With no resolver, the document does not fetch external resources such as DTDs or
                ' entities while loading.
                xmlDocument.XmlResolver = Nothing
                ' Malformed XML throws here, and the Catch block turns that into a False result.
                xmlDocument.LoadXml(strData)

                Stamm1 = New Stammdaten

                If Not Stamm1.fill(xmlDocument) Then
                    m_log.Log("PRIVETEC04: Fehler beim Einlesen des XML", gSeverityCodes.Error)
                    ret = False
                End If
            End If

            If ret = True Then

                ' A missing header sets ret to False, and every later check needs ret to be True,
                ' so none of them run.
                If Not Stamm1.HasResultHeader Then
                    ret = False
                    m_log.Log("PRIVETEC04: Kein ResultHeader in XML vorhanden", gSeverityCodes.Error)
                End If

                ' Only the first failing section is reported. For example, an empty PartnerNat
                ' number stops the PartnerJur, address and VV checks.
                If ret And Stamm1.HasPartnerNat Then
                    If Stamm1._ResultContent._partnerNat._partnerNummer = "" Then
                        Stamm1.HasPartnerNat = False
                        ret = False
                        m_log.Log("PRIVETEC04: Fehler in PartnerNat, keine Partnernummer", gSeverityCodes.Error)
                    End If
                End If

                If ret And Stamm1.HasPartnerJur Then
                    If Stamm1._ResultContent._partnerJur._partnerNummer = "" Then
                        Stamm1.HasPartnerJur = False
                        ret = False
                        m_log.Log("PRIVETEC04: Fehler in PartnerJur, keine Partnernummer", gSeverityCodes.Error)
                    End If
                End If

                If ret And Stamm1.HasHauptadresse Then
                    ' The main address is checked by its object reference number rather than by a
                    ' partner number field.
                    If Stamm1._ResultContent._hauptAdresse._objektRefNr = "" Then
                        Stamm1.HasHauptadresse = False
                        ret = False
                        m_log.Log("PRIVETEC04: Fehler in Hauptadresse, keine Partnernummer", gSeverityCodes.Error)
                    End If
                End If

                If ret And Stamm1.HasVersandadresse Then
                    If Stamm1._ResultContent._versandAdresse._objektRefNr = "" Then
                        Stamm1.HasVersandadresse = False
                        ret = False
                        m_log.Log("PRIVETEC04: Fehler in VersandAdresse, keine Partnernummer", gSeverityCodes.Error)
                    End If
                    ' The shipping address needs both _objektRefNr and _objektNr. The second test
                    ' runs only if the first one passed.
                    If ret And Stamm1._ResultContent._versandAdresse._objektNr = "" Then
                        Stamm1.HasVersandadresse = False
                        ret = False
                        m_log.Log("PRIVETEC04: Fehler in VersandAdresse, keine objektNr (Bezug zu Partnernummer Versandadresse)", gSeverityCodes.Error)
                    End If
                End If

                If ret And Stamm1.HasVV Then
                    If Stamm1._ResultContent._vv._PartnerNummer = "" Then
                        Stamm1.HasVV = False
                        ret = False
                        m_log.Log("PRIVETEC04: Fehler in VV, keine Partnernummer", gSeverityCodes.Error)
                    End If
                End If

                ' Exit Try jumps to the final Return, so the method returns False after this
                ' summary entry is logged.
                If ret = False Then
                    m_log.Log("PRIVETEC04: Validierung ENDE NOK", gSeverityCodes.Error)
                    Exit Try
                End If

            End If

        Catch ex As Exception
            m_log.Log("PRIVETEC04: Error Load: " & ex.Message, gSeverityCodes.Error)
            ' Any exception from parsing, filling or the section checks ends the load with False.
            Return False
        End Try

        Return ret

    End Function

#End Region

#Region "printouts valid / not valid"

    ' Validates xmlDocument against xmlSchemaDocument.
    Private Function IsValid(ByVal xmlImportFile As FileInfo) As Boolean

        Try

            ' The file is opened by its full path. A missing or unreadable file throws, which is
            ' caught and returns False.
            Using xmlTextReader As New XmlTextReader(xmlImportFile.FullName)
            Using validatingReader As New XmlValidatingReader(xmlTextReader)

            AddHandler validatingReader.ValidationEventHandler, AddressOf ValidationCallback

            ' The reset must come before reading, because the callback can only clear the flag and
            ' never sets it back to True.
            _validationSuccess = True

            ' Reading every node is what drives validation. Each error raises the callback, and
            ' reading continues after it.
            While validatingReader.Read()
                ' Read the entire Xml document.
            End While

            ' Clean up.
            validatingReader.Close()
            xmlTextReader.Close()

            Return _validationSuccess
            End Using
            End Using

        Catch ex As Exception
            _validationSuccess = False
            Return _validationSuccess
        End Try

    End Function

    Private Function IsValid(ByVal strData As String) As Boolean

        Try

            ' Does the same as the file overload, but reads the XML text from memory.
            Using xmlTextReader As New XmlTextReader(New StringReader(strData))
            Using validatingReader As New XmlValidatingReader(xmlTextReader)

            AddHandler validatingReader.ValidationEventHandler, AddressOf ValidationCallback

            _validationSuccess = True

            While validatingReader.Read()
                ' Read the entire Xml document.
            End While

            ' Clean up.
            validatingReader.Close()
            xmlTextReader.Close()

            Return _validationSuccess
            End Using
            End Using

        Catch ex As Exception
            _validationSuccess = False
            Return _validationSuccess
        End Try

    End Function

    Private Sub ValidationCallback(ByVal sender As Object, _
        ByVal args As ValidationEventArgs)
        Try
            ' With several errors, each one logs its own line and the flag stays False.
            _validationSuccess = False
            m_log.Log("PRIVETEC04: Validation error: " & args.Message & Environment.NewLine, gSeverityCodes.Error)

        Catch ex As Exception
            ' The rethrown exception comes out of the reader's Read call, and IsValid catches it
            ' and returns False.
            Throw ex
        End Try

    End Sub

#End Region

End Module
