' Loads geoSettings.json from the running assembly's folder into a Hashtable of dsGeoObject
' entries, keyed by each dataset's dsNameContains text. For each element of the Datasets array, it
' copies the Default, All and UseURL strings from the first GeoInfo element. It also copies that
' element's GeoSpecific list. Any failure shows a message box and returns the entries built so
' far, possibly none.
Imports System.Reflection
Imports System.IO
Imports Newtonsoft.Json.Linq

Public Module jsonGeoConfigReader
    Public Function ReadJsonGeoConfig() As Hashtable

        Dim retObj As Hashtable = New Hashtable
        Try

            Dim appPath As String = Path.GetDirectoryName(New Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath)

            Dim sr As StreamReader = New StreamReader(appPath + "\geoSettings.json")
            Dim sjson = sr.ReadToEnd()
            sr.Close()

            Dim obj = JObject.Parse(sjson)

            ' A missing Datasets key gives Nothing, and then an empty table is returned.
            Dim jArr As JArray = obj("Datasets")

            If jArr IsNot Nothing Then

                For i As Integer = 0 To jArr.Count - 1

                    Dim dsObj As New dsGeoObject

                    Dim jobj = CType(jArr(i), JObject)

                    ' Without dsNameContains, dsPath stays Nothing.
                    Dim tok As JToken = jobj.Item("dsNameContains")

                    If tok IsNot Nothing Then
                        dsObj.dsPath = tok.ToString()
                    End If

                    Dim geoInfoToken As JToken = jobj.Item("GeoInfo")

                    If geoInfoToken IsNot Nothing Then

                        Dim geoHT As New Hashtable
                        ' Only the first element of the GeoInfo array is read.
                        Dim geoInfo = CType(geoInfoToken(0), JObject)

                        ' An absent key converts to Nothing, so that key is simply left out of
                        ' geoHT.
                        Dim defaultGeo As String = geoInfo.Item("Default")

                        If defaultGeo IsNot Nothing Then
                            geoHT.Add("Default", defaultGeo)
                        End If

                        Dim allGeo As String = geoInfo.Item("All")

                        If allGeo IsNot Nothing Then
                            geoHT.Add("All", allGeo)
                        End If

                        Dim urls As String = geoInfo.Item("UseURL")

                        If urls IsNot Nothing Then
                            geoHT.Add("UseURL", urls)
                        End If


                        Dim specific As JArray = geoInfo.Item("GeoSpecific")


                        If specific IsNot Nothing Then
                            If specific.Count > 0 Then
                                For n As Integer = 0 To specific.Count - 1

                                    Dim geoSpec As New geoSpecificAttributes
                                    Dim gspecJobj = CType(specific(n), JObject)

                                    Dim geoName As JToken = gspecJobj.Item("name")

                                    Dim useName As JToken = gspecJobj.Item("useName")

                                    Dim useURL As JToken = gspecJobj.Item("useURL")

                                    ' A missing name, useName or useURL key leaves that field
                                    ' Nothing.
                                    geoSpec.name = geoName
                                    geoSpec.useName = useName
                                    geoSpec.useURL = useURL

                                    dsObj.geoAttrs.Add(geoSpec)

                                Next


                            End If
                        End If

                        dsObj.geoInfoHT = geoHT

                    End If

                    ' The first dataset with a given dsPath is kept and later duplicates are
                    ' skipped. A Nothing dsPath makes ContainsKey throw, which ends loading
                    ' through the Catch.
                    If Not retObj.ContainsKey(dsObj.dsPath) Then
                        retObj.Add(dsObj.dsPath, dsObj)
                    End If

                Next

            End If

        Catch ex As Exception
            ' The box waits for the user to dismiss it, then the partly filled table is returned.
            MsgBox("ReadJsonGeoConfig : Unable to read geo settings.")
        End Try

        Return retObj

    End Function

End Module
