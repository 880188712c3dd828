' Migrates the program's settings in the local-machine registry from the last recorded schema step
' to the newest one. Main reads the recorded step number once, then runs in ascending order every
' step whose number is higher, and each step writes its own number back when it finishes. Each
' step sits in its own Try block, so a step that throws is silently skipped and the later steps
' still run. Option Compare Text makes the Like patterns and InStr below case-insensitive.
Option Compare Text
Module RunUpdate
    Sub Main()
        ' Full path starting with the HKEY_LOCAL_MACHINE root name, as LocalSettings needs; steps
        ' 7 and 9 open the same key through a relative path instead.
        Dim strPath As String = Microsoft.Win32.Registry.LocalMachine.ToString() & "\Software\DALVEREX GmbH\SwitchProfile"
        ' The leading backslash is removed with Substring(1) before use, because OpenSubKey
        ' expects a path relative to the root.
        Dim strConnPath As String = "\Comm\ConnMgr\Providers\{7C4B7A38-5FF7-4bc1-80F6-5DA7870BB1AA}\Connections\"
        ' from version 1.9.0 on all settings will be in subfolder 0

        ' update version
        Dim RunVersion As Integer
        Dim strversion As String = LocalSettings.loadString(strPath, "RunUpdate")
        ' A fresh install has no recorded step, so it starts at 0 and every step below runs.
        If strversion = "" Then strversion = "0"
        ' RunVersion stays fixed for the whole run, so every check below compares against the
        ' number read here, even though each step writes a newer one.
        RunVersion = CInt(strversion)
        Try
            If RunVersion < 1 Then
                ' Defaults are seeded only when no first profile exists, using ProfBt0 as the
                ' marker.
                If LocalSettings.loadString(strPath, "ProfBt0") = String.Empty Then
                    LocalSettings.save(strPath, "ProfBt0", "1")
                    LocalSettings.save(strPath, "ProfPhone0", "1")
                    LocalSettings.save(strPath, "ProfWiFi0", "1")
                    LocalSettings.save(strPath, "ProfName0", "Name of profile 1")
                    LocalSettings.save(strPath, "StatusPhone", "1")
                    LocalSettings.save(strPath, "ProfileMax", 9)
                End If

                ' loadInt gives 0 for a missing value, so a missing or too small wait such as 500
                ' is replaced, while a wait of 1500 is kept.
                If LocalSettings.loadInt(strPath, "WaitPhone") < 1000 Then LocalSettings.save(strPath, "WaitPhone", 20000)
                If LocalSettings.loadInt(strPath, "WaitOther") < 1000 Then LocalSettings.save(strPath, "WaitOther", 2000)
                LocalSettings.save(strPath, "RunUpdate", "1") 'do not forget to change vers# in frmsettings_load()
            End If
        Catch ex As Exception
        End Try
        ' prepare update to version 1.9 with sub keys for settings
        Try
            If RunVersion < 2 Then
                Dim iProfile As Integer
                ' Format(iProfile, "0") gives one digit. For a connection subkey "X", ProfData3 is
                ' copied to ProfData3X.
                For iProfile = 0 To 9
                    ' The connection subkey names are read again for each of the ten profiles; if
                    ' the key cannot be opened, the exception ends this step before 2 is recorded.
                    For Each strSubkeyname As String In Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strConnPath.Substring(1), False).GetSubKeyNames()

                        LocalSettings.save(strPath, "ProfData" & Format(iProfile, "0") & strSubkeyname, LocalSettings.loadString(strPath, "ProfData" & Format(iProfile, "0")))

                    Next strSubkeyname
                Next
                LocalSettings.save(strPath, "RunUpdate", "2")
            End If
        Catch ex As Exception
        End Try

        Try
            ' Unlike step 1, this step overwrites the phone wait no matter what it holds.
            If RunVersion < 3 Then
                'HandleTimer
                LocalSettings.save(strPath, "WaitPhone", 20000)
                LocalSettings.save(strPath, "RunUpdate", "3")
            End If
        Catch ex As Exception
        End Try

        Try
            ' There is no step 4, so a store that recorded 3 goes straight to 5.
            If RunVersion < 5 Then
                LocalSettings.save(strPath, "OsVersion65", "005002021000")
                LocalSettings.save(strPath, "RunUpdate", "5")
            End If
        Catch ex As Exception
        End Try

        Try
            ' sizes are calculated differently now
            If RunVersion < 6 Then
                ' All three heights are reset to 50 regardless of their earlier values.
                LocalSettings.save(strPath, "HeightOther", 50)
                LocalSettings.save(strPath, "HeightButton", 50)
                LocalSettings.save(strPath, "HeightLabel", 50)
                LocalSettings.save(strPath, "RunUpdate", "6")
            End If
        Catch ex As Exception
        End Try

        Try
            ' profile elements have some extra digits
            If RunVersion < 7 Then
                Const RegKeyAdd As String = "Software\DALVEREX GmbH\SwitchProfile"
                ' The key is opened writable because this step deletes values. The name list is
                ' taken once, so values written during the loop, such as ProfBt03, are not visited
                ' again.
                Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegKeyAdd, True)


                ' collect all value strings
                Dim RegValues() As String = RegKey.GetValueNames
                For Each RegValue As String In RegValues
                    ' Each renaming branch inserts a 0 after the prefix and writes the copy before
                    ' deleting the old name: ProfBt3 becomes ProfBt03, and the seeded ProfBt0
                    ' becomes ProfBt00.
                    If RegValue Like "AlwaysDataConnect*" Then
                        LocalSettings.save(strPath, Replace(RegValue, "AlwaysDataConnect", "AlwaysDataConnect0"), LocalSettings.loadInt(strPath, RegValue))
                        ' delete old value
                        RegKey.DeleteValue(RegValue)
                    ElseIf RegValue Like "ProfBt*" Then
                        LocalSettings.save(strPath, Replace(RegValue, "ProfBt", "ProfBt0"), LocalSettings.loadString(strPath, RegValue))
                        ' delete old value
                        RegKey.DeleteValue(RegValue)
                    ElseIf RegValue Like "ProfData*" Then
                        ' Only names longer than nine characters are copied. The bare ProfData3
                        ' (nine characters) is dropped, ProfData3X from step 2 becomes
                        ' ProfData03X, and both old names are deleted.
                        If Len(RegValue) > 9 Then LocalSettings.save(strPath, Replace(RegValue, "ProfData", "ProfData0"), LocalSettings.loadString(strPath, RegValue))
                        ' delete old value 
                        RegKey.DeleteValue(RegValue)

                    ElseIf RegValue Like "HeightButtons" Then
                        ' delete unused value
                        RegKey.DeleteValue(RegValue)
                    ElseIf RegValue Like "ProfName*" Then
                        LocalSettings.save(strPath, Replace(RegValue, "ProfName", "ProfName0"), LocalSettings.loadString(strPath, RegValue))
                        ' delete old value
                        RegKey.DeleteValue(RegValue)

                    ElseIf RegValue Like "ProfPhone*" Then
                        LocalSettings.save(strPath, Replace(RegValue, "ProfPhone", "ProfPhone0"), LocalSettings.loadString(strPath, RegValue))
                        ' delete old value
                        RegKey.DeleteValue(RegValue)

                    ElseIf RegValue Like "ProfRinger*" Then
                        LocalSettings.save(strPath, Replace(RegValue, "ProfRinger", "ProfRinger0"), LocalSettings.loadInt(strPath, RegValue))
                        ' delete old value
                        RegKey.DeleteValue(RegValue)

                    ElseIf RegValue Like "ProfRunA*" Then
                        ' convert timers
                        If InStr(RegValue, "time") = 0 Then
                            LocalSettings.save(strPath, Replace(RegValue, "ProfRunA", "ProfRunA0"), LocalSettings.loadString(strPath, RegValue))
                            RegKey.DeleteValue(RegValue)
                        Else
                            ' Timer names containing "time" in any case keep their name and are
                            ' rewritten as two digits, so a stored 5 becomes 05. A non-numeric
                            ' value throws, which ends the step.
                            LocalSettings.save(strPath, RegValue, Format(Convert.ToInt32(LocalSettings.loadString(strPath, RegValue)), "00"))
                        End If
                    ElseIf RegValue Like "ProfRun*" Then
                        ' This branch is reached only by names the ProfRunA branch did not take,
                        ' since ProfRun* also matches ProfRunA names, so that branch must stay
                        ' first.
                        LocalSettings.save(strPath, Replace(RegValue, "ProfRun", "ProfRun0"), LocalSettings.loadString(strPath, RegValue))
                        ' delete old value
                        RegKey.DeleteValue(RegValue)

                    ElseIf RegValue Like "ProfVolRinger*" Then
                        ' ProfVolRinger names do not match ProfRinger*, because Like anchors the
                        ' pattern at the start of the name.
                        LocalSettings.save(strPath, Replace(RegValue, "ProfVolRinger", "ProfVolRinger0"), LocalSettings.loadString(strPath, RegValue))
                        ' delete old value
                        RegKey.DeleteValue(RegValue)

                    ElseIf RegValue Like "ProfVolSystem*" Then
                        LocalSettings.save(strPath, Replace(RegValue, "ProfVolSystem", "ProfVolSystem0"), LocalSettings.loadString(strPath, RegValue))
                        ' delete old value
                        RegKey.DeleteValue(RegValue)

                    ElseIf RegValue Like "ProfWiFi*" Then
                        LocalSettings.save(strPath, Replace(RegValue, "ProfWiFi", "ProfWiFi0"), LocalSettings.loadString(strPath, RegValue))
                        ' delete old value
                        RegKey.DeleteValue(RegValue)


                    End If
                Next
                RegKey.Close()
                LocalSettings.save(strPath, "RunUpdate", "7") 'do not forget to change vers# in frmsettings_load()
            End If
        Catch ex As Exception
        End Try

        Try
            If RunVersion < 8 Then
                ' new option for maximum number of profiles that user can handle.
                LocalSettings.save(strPath, "ProfileMax", 9)
                LocalSettings.save(strPath, "RunUpdate", "8") 'do not forget to change vers# in frmsettings_load()
            End If
        Catch ex As Exception
        End Try

        Try
            If RunVersion < 9 Then
                ' current profiles hold strings which need to be integers
                Const RegKeyAdd As String = "Software\DALVEREX GmbH\SwitchProfile"
                ' This is the same key as in step 7, so when that step succeeded the names seen
                ' here are already the renamed ones such as ProfBt03.
                Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegKeyAdd, True)


                ' collect all value strings
                Dim RegValues() As String = RegKey.GetValueNames
                For Each RegValue As String In RegValues
                    If RegValue Like "ProfWiFi*" Then
                        ' Val reads the leading number of the text and ignores the rest: "03"
                        ' gives 3, and an empty or non-numeric value gives 0.
                        LocalSettings.save(strPath, RegValue, Val(LocalSettings.loadString(strPath, RegValue)))
                    ElseIf RegValue Like "ProfBt*" Then
                        LocalSettings.save(strPath, RegValue, Val(LocalSettings.loadString(strPath, RegValue)))
                    ElseIf RegValue Like "ProfData*" Then
                        LocalSettings.save(strPath, RegValue, Val(LocalSettings.loadString(strPath, RegValue)))
                    ElseIf RegValue Like "ProfPhone*" Then
                        LocalSettings.save(strPath, RegValue, Val(LocalSettings.loadString(strPath, RegValue)))
                    End If
                Next
                RegKey.Close()
                ' The last recorded step is 9; any later step needs a higher number, its own Try
                ' block and its own RunUpdate write.
                LocalSettings.save(strPath, "RunUpdate", "9") 'do not forget to change vers# in frmsettings_load()
            End If
        Catch ex As Exception
        End Try

    End Sub
End Module
