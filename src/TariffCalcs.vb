Imports System.Data
Imports System.Data.SqlClient

Public Class TariffCalcs
    'This is the scheme calculation routines
    'Rules for testing
    'prdDoCalcs - which is the Tariffs for CALCULATING the claim amounts alone - NO TB stuff comes in here
    Shared Function CalcTariffAmt(ByVal xCon As String, ByVal xTar As String, ByVal xStartDate As String, _
                                  ByVal xDicipline As String, ByVal xClaimAmt As Decimal, ByVal xUnits As Decimal, _
                                  ByVal xScheme As String, Optional ByVal IsSchemeID As Boolean = False)
        'Tariff structure
        'Start date
        'Tariff Code
        'Dicipline - FK
        Dim dTariffAmt As Decimal
        Dim xCharge As String = String.Empty
        Dim xTariffCode As String
        Dim xUnitsFound, xToothFound As String
        Dim dCalcAmt As Decimal
        dCalcAmt = 0
        xTariffCode = String.Empty
        Dim myCon As New SqlConnection(xCon)
        Try

            myCon.Open()
            If IsSchemeID = False Then
                Dim objCmd As New SqlCommand("Select tSchemeCode from tblSchemeTable where id = @id", myCon)
                objCmd.Parameters.AddWithValue("@id", xScheme)
                Dim dr As SqlDataReader
                dr = objCmd.ExecuteReader
                If dr.HasRows Then
                    While dr.Read
                        xScheme = dr("tSchemeCode")
                    End While
                End If

                dr.Close()

            End If


            Dim myCmd As New SqlCommand
            myCmd = New SqlCommand("SELECT id, tTariffCode, tTariffDesc, nTariffUnit, dActiveDate, dInActiveDate, tTariffFeeStructure, tTafiffPriceStructure, FK_id_Dicipline, nTariffNHRPLAmt, fUnits, fMOD, fHOSP, fTooth, fGender, fAge, fPAY, fSensitive, fCharge FROM listTariff WHERE (tTariffCode = @Tar) AND (dActiveDate <= @StartDate) AND (dInActiveDate >= @StartDate) AND (FK_id_Dicipline = @Dicipline) AND tSchemeCode = @Scheme", myCon)
            myCmd.Parameters.AddWithValue("@Tar", If(xTar, String.Empty))
            myCmd.Parameters.AddWithValue("@StartDate", If(xStartDate, String.Empty))
            myCmd.Parameters.AddWithValue("@Dicipline", If(xDicipline, String.Empty))
            myCmd.Parameters.AddWithValue("@Scheme", If(xScheme, String.Empty))
            Dim dr2 As SqlDataReader
            dr2 = myCmd.ExecuteReader
            If dr2.HasRows Then
                While dr2.Read
                    'Get the code in the table
                    If IsDBNull(dr2("tTariffCode")) Then
                        xTariffCode = String.Empty
                    Else
                        xUnitsFound = dr2("fUnits")
                        xToothFound = dr2("fTooth")
                        xCharge = dr2("fCharge")
                        dTariffAmt = dr2("nTariffNHRPLAmt")
                        xTariffCode = dr2("tTariffCode")
                    End If

                End While

                'That is should at least be found now
                myCon.Close()
            Else
                If xScheme = "09" Then
                    'No tariff found so read NHRPL cos there has to be a tariff somewhere
                    Dim myCon2 As New SqlConnection(xCon)
                    myCon2.Open()
                    xScheme = "10"
                    Dim myCmd2 As New SqlCommand
                    myCmd2 = New SqlCommand("SELECT id, tTariffCode, tTariffDesc, nTariffUnit, dActiveDate, dInActiveDate, tTariffFeeStructure, tTafiffPriceStructure, FK_id_Dicipline, nTariffNHRPLAmt, fUnits, fMOD, fHOSP, fTooth, fGender, fAge, fPAY, fSensitive, fCharge FROM listTariff WHERE (tTariffCode = @Tar) AND (dActiveDate <= @StartDate) AND (dInActiveDate >= @StartDate) AND (FK_id_Dicipline = @Dicipline) AND tSchemeCode = @Scheme", myCon2)
                    myCmd2.Parameters.AddWithValue("@Tar", If(xTar, String.Empty))
                    myCmd2.Parameters.AddWithValue("@StartDate", If(xStartDate, String.Empty))
                    myCmd2.Parameters.AddWithValue("@Dicipline", If(xDicipline, String.Empty))
                    myCmd2.Parameters.AddWithValue("@Scheme", If(xScheme, String.Empty))
                    Dim dr3 As SqlDataReader
                    dr3 = myCmd2.ExecuteReader
                    If dr3.HasRows Then
                        While dr3.Read
                            'Get the code in the table
                            If IsDBNull(dr3("tTariffCode")) Then
                                xTariffCode = String.Empty
                            Else
                                xUnitsFound = dr3("fUnits")
                                xToothFound = dr3("fTooth")
                                xCharge = dr3("fCharge")
                                dTariffAmt = dr3("nTariffNHRPLAmt")
                                xTariffCode = dr3("tTariffCode")
                            End If

                        End While

                    End If
                    myCon2.Close()

                End If
            End If

            'Now we have the tariff code no matter what period apply the tariff
            If Not String.IsNullOrEmpty(xTariffCode) Then
                'DIfferent tariffs use different calcs depening on whether the tariff amount/unit is flat or depends on Units
                'Get the units found in the TariffAmount table
                'Get the tariff amount - 
                'Either will be a flat rate ratExp or ratUnits so tariff amount*units(or not)*tooth(or not). Unless ratExp where the amount is actually for charge
                'Usually the tariff per unit * units
                'Rules of the 8 tariff calcs working in units and/or per tooth basis


                If xCharge = "T" Then
                    'If only 1 unit required then no need to do the more complicated approach
                    If xUnits = 1 Then
                        dCalcAmt = dTariffAmt
                    Else
                        dCalcAmt = xUnits * dTariffAmt
                    End If
                Else
                    'Expression - so return the actual value sent back - it is what it is
                    dCalcAmt = xClaimAmt
                End If
                'Last confirm that the value does not exceed the claimed amount
                If dCalcAmt > xClaimAmt Then
                    dCalcAmt = xClaimAmt
                End If

            End If


        Catch ex As Exception
            MsgBox("Tariff calculation problems when doing the tariff calc on " + xTar)
            Return 0
        Finally
            myCon.Close()
        End Try
        Return dCalcAmt

    End Function

    Shared Function CheckNetworkPractice(ByVal ConStr As String, ByVal xPrac As String, ByVal xDate As Date, ByVal xScheme As String)
        'xDate is the date of procedure
        Dim ds As DataSet
        Dim objCon As New SqlConnection(ConStr)
        Dim cmdString As String
        cmdString = "Select * from lstNetworkDr where nPracNo = @PracNo and fk_tblNetwork > 1"
        Dim empAdapter As New SqlDataAdapter(cmdString, objCon)
        empAdapter.SelectCommand.Parameters.AddWithValue("@PracNo", If(xPrac, String.Empty))
        Dim rw As DataRow

        ds = New DataSet
        empAdapter.Fill(ds, "lstNetworkDR")

        If ds.Tables("lstNetworkDr").Rows.Count = 0 Then
            Return xScheme
        Else
            For Each rw In ds.Tables("lstNetworkDr").Rows
                'Need to check if the procedure was done within the network
                If xDate >= rw("JoinDate") Then
                    If rw("NetworkStatus") = "Resign" Then
                        If xDate <= rw("ResignDate") Then
                            xScheme = "09"
                        End If
                    Else
                        xScheme = "09"
                    End If

                    Return xScheme
                Else
                    'Exit unless a record found that is later than this one which is not possible
                    Return xScheme
                End If

            Next
        End If

        Return xScheme
    End Function

End Class
