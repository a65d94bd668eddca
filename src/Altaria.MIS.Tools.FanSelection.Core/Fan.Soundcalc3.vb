' Estimates a fan's band sound levels at its design speed and pressure from tabulated test
' spectra, then combines them into grouped output values. Soundcalc3 picks a tabulated speed,
' scales the pressure to it and takes the two table rows around that pressure. It normalises both
' 24-band spectra over a frequency coordinate, resamples them at design-speed coordinates and
' blends them by pressure. The blended levels are converted back and written to
' SoundInformationInlet and ModFan.PSWL. It reads ModFan.PS and ModFan.DIA and overwrites
' ModFan.Nc, SPL and SPLA.
Imports Altaria.MIS.Tools.FanSelection.Data
Imports Altaria.MIS.Tools.FanSelection.Data.[Shared]

Partial Public Class Fan
	Public Sub Soundcalc3(ByVal DriveLetter As String, ByVal NCK As Single, ByVal FanType As String, ByVal SRef As Single, ByVal SoundInformationOutlet() As Object,
						ByVal SoundInformationInlet() As Object, ByVal Dia2 As Single, ByVal FSIZE As Single, ByVal Fan_Quantity As Single)
		Dim SPPT(30) As Object                   'Array containing Total SPL per octave
		Dim SPPTA(30) As Object                  'Array containing Total SPL per octave
		Dim SPPT_TOT(30) As Object               'Array containing Total SPL per octave
		Dim SPPTA_TOT(30) As Object              'Array containing Total SPL per octave
		Dim NPT(30) As Object                    'array containing Noise-Power per octave (PT)
		Dim NPA(30) As Object                    'array containing Noise-Power per octave (PA)
		Dim Leq(30) As Double
		Dim Lweis(30) As Object
		ModFan.Nc = NCK
		Dim Angle As Double
		Dim PSOC As Single
		Dim M As Single
		Dim MWS As Single
		Dim NWS As Single
		Dim OCF, TRS As Single
		Dim Tip_Speed As Single
		Dim K As Integer
		Dim DB As Single
		Dim rst_elpf_sound As Recordset
		Dim rst_OCTAVES As Recordset
		Dim Sound_Power_Lwa_noise_final As Single
		Dim GaugeX As Single
		Dim TableRPM As Object
		Dim Q As Integer
		Dim Sound_Power_Ps_Temp As Single
		Dim Sound_Power_Ps_minus_one As Single
		Dim Sound_Power_Ps_Tempo As Single
		Dim L As Integer
		Dim CFNY As String
		Dim NY As Integer
		Dim Interact As Single
		Dim FNPS2 As Single
		Dim WS_band3 As Single
		Dim JUNK2 As Single
		Dim K1 As Integer
		Dim C2, AA2, R1, R2 As Single
		Dim PS_Band3 As Single
		Dim J123 As Single
		Dim RPS As Single
		PSOC = ModFan.PS


		'Bringing all of the SPL's to the Design RPM - NCK
		'Find the Specification Sound Level of the Purchased Fan

		rst_OCTAVES = GetRecordset("select * from OCTAVES")
		GaugeX = 0.085
		Q = 1
		' Takes the first tabulated speed above the design speed, or the highest if none is above:
		' with speeds 1000, 1500 and 2000, a design speed of 1200 gives 1500, and 2500 gives 2000.
		rst_elpf_sound = GetRecordset(String.Format("select distinct RPM from [elpf_sound] where [Size] = '{0}' order by RPM asc", Trim(FSIZE)))
		rst_elpf_sound.MoveFirst()
		Do While Not rst_elpf_sound.Eof
			If rst_elpf_sound("RPM") > ModFan.Nc Then
				TableRPM = rst_elpf_sound("rpm")
				Exit Do
			End If
			rst_elpf_sound.MoveNext()
			If rst_elpf_sound.Eof Then
				rst_elpf_sound.MovePrevious()
				TableRPM = rst_elpf_sound("rpm")
				Exit Do
			End If
		Loop
		' Scales the design pressure to the table speed by the squared speed ratio, e.g. 2 at 1200
		' rpm becomes 2 × (1500/1200)² = 3.125.
		Sound_Power_Ps_minus_one = PSOC * (TableRPM / ModFan.Nc) ^ 2
		rst_elpf_sound = GetRecordset("select * from [elpf_sound] where [Size] = '" & Trim(FSIZE) & "' and RPM = " & TableRPM & " order by PS asc")
		rst_elpf_sound.MoveFirst()
		' Q counts rows passed before the first PS not below the scaled pressure. The steps back
		' leave the cursor on the lower of two adjacent rows: with PS 1, 2, 3, 4, a pressure of
		' 2.5 lands on 2, above 4 lands on 3, and below 1 stays on 1.
		Do While Not rst_elpf_sound.Eof
			If Sound_Power_Ps_minus_one <= rst_elpf_sound("PS") Then
				Exit Do
			End If
			Q = Q + 1
			rst_elpf_sound.MoveNext()
			If rst_elpf_sound.Eof Then
				Exit Do
			End If
		Loop
		If rst_elpf_sound.Eof Then
			rst_elpf_sound.MovePrevious()
		End If
		If Q <> 1 Then
			rst_elpf_sound.MovePrevious()
		End If
		Sound_Power_Ps_Tempo = rst_elpf_sound("PS")
		L = 1
		Do
			CFNY = "SPL" & Trim(Str(L))
			ModFan.SPL(L) = rst_elpf_sound(CFNY)
			L = L + 1
		Loop While L <= 24
		' The next row supplies the upper pressure and the spectrum that SPL is later blended
		' toward.
		rst_elpf_sound.MoveNext()
		Sound_Power_Ps_Temp = rst_elpf_sound("PS")
		L = 1
		Do
			CFNY = "SPL" & Trim(Str(L))
			ModFan.SPLA(L) = rst_elpf_sound(CFNY)
			L = L + 1
		Loop While L <= 24
		NY = rst_elpf_sound("BLADES")
		Tip_Speed = rst_elpf_sound("RPM") * NY / 60
		RPS = 10 * FNL(Tip_Speed / rst_elpf_sound("RPM")) + 20
		K = 0
		L = 1
		K1 = 1
		rst_OCTAVES.MoveFirst()
		Do While Not rst_OCTAVES.Eof
			' Each level is normalised by removing speed, diameter and bandwidth terms and adding
			' Interact, which Leq later subtracts again; NPA holds the matching coordinate.
			Interact = 10 * FNL(1 + (1125 / (((3.1416 * rst_OCTAVES("CF")) * GaugeX) * ModFan.DIA)) ^ 1.88)
			SPPT(L) = ModFan.SPL(K1) - 40 * FNL(rst_elpf_sound("RPM") / 1000) - 70 * FNL(ModFan.DIA / 20) - 10 * FNL(rst_OCTAVES("BW")) + Interact
			SPPTA(L) = ModFan.SPLA(K1) - 40 * FNL(rst_elpf_sound("RPM") / 1000) - 70 * FNL(ModFan.DIA / 20) - 10 * FNL(rst_OCTAVES("BW")) + Interact
			' The first band whose UF exceeds the blade-pass value gets one extra point at RPS,
			' placed before or after the band's own point by comparing with CF; K blocks a second
			' insertion.
			If (Tip_Speed < rst_OCTAVES("UF")) And K <> 1 Then
				If Tip_Speed < rst_OCTAVES("CF") Then
					NPA(L) = RPS
					NPA(L + 1) = 10 * FNL(rst_OCTAVES("CF") / rst_elpf_sound("RPM")) + 20
					SPPT(L + 1) = SPPT(L)
					SPPTA(L + 1) = SPPTA(L)
				Else
					NPA(L) = 10 * FNL(rst_OCTAVES("CF") / rst_elpf_sound("RPM")) + 20
					NPA(L + 1) = RPS
					SPPT(L + 1) = SPPT(L)
					SPPTA(L + 1) = SPPTA(L)
				End If
				L = L + 1
				K = 1
			Else
				NPA(L) = 10 * FNL(rst_OCTAVES("CF") / rst_elpf_sound("RPM")) + 20
			End If
			L = L + 1
			K1 = K1 + 1
			rst_OCTAVES.MoveNext()
		Loop
		MWS = 0
		NWS = 0
		M = 0
		DB = 0
		' Least-squares line through the last six points: AA2 is the slope and R2 the intercept,
		' and NPA(L) is where the line reaches zero.
		For Q = L - 6 To L - 1
			MWS = NPA(Q) + MWS
			NWS = SPPT(Q) + NWS
			DB = NPA(Q) ^ 2 + DB
			M = NPA(Q) * SPPT(Q) + M
		Next Q
		AA2 = ((MWS * NWS / 6 - M) / ((MWS ^ 2 / 6) - DB))
		WS_band3 = MWS / 6
		JUNK2 = NWS / 6
		R2 = JUNK2 - AA2 * WS_band3
		NPA(L) = -R2 / AA2
		NWS = 0
		M = 0
		For Q = L - 6 To L - 1
			NWS = SPPTA(Q) + NWS
			M = NPA(Q) * SPPTA(Q) + M
		Next Q
		' Fits SPPTA over the same six coordinates, reusing MWS and DB, and evaluates it at that
		' endpoint.
		C2 = ((MWS * NWS / 6 - M) / ((MWS ^ 2 / 6) - DB))
		R1 = NWS / 6 - C2 * WS_band3
		SPPTA(L) = NPA(L) * C2 + R1

		'Estimate the Noise Data of the Fan at the Design RPM for inputs into extrapolation and interpolation.

		NPA(0) = 0
		SPPT(0) = SPPT(1)
		SPPTA(0) = SPPTA(1)

		Q = 0
		rst_OCTAVES.MoveFirst()
		Do While Not rst_OCTAVES.Eof
			NPT(Q) = 10 * FNL(rst_OCTAVES("CF") / ModFan.Nc) + 20
			Q = Q + 1
			rst_OCTAVES.MoveNext()
		Loop
		' Sets where the search starts; coordinates below NPA(1) get the flat low-end level.
		If (NPT(0) > NPA(1)) And (NPT(1) < NPA(2)) Then
			Q = 2
			K1 = 0
		Else
			If NPT(0) > NPA(1) Then
				Q = 1
				K1 = 0
				Do While Not (NPA(Q) > NPT(0))
					Q = Q + 1
				Loop
			Else
				If NPT(0) = NPA(1) Then
					Q = 0
					K1 = 0
				Else
					If NPT(0) < NPA(1) Then
						Q = 2
						K1 = 0
						Do While Not NPT(K1) > NPA(1)
							SPPT_TOT(K1) = SPPT(0)
							SPPTA_TOT(K1) = SPPTA(0)
							K1 = K1 + 1
						Loop
					End If
				End If
			End If
		End If
		Do While K1 < 24
			' The scan resumes from the previous Q, so both coordinate lists must rise. It stops
			' at the segment where NPA(Q-1) < NPT(K1) <= NPA(Q).
			For Q = Q To 26
				If Q > 0 Then
					If NPA(Q - 1) < NPT(K1) And NPA(Q) >= NPT(K1) Then
						Exit For
					End If
				End If
			Next Q
			FNPS2 = NPA(Q) - NPA(Q - 1)
			If FNPS2 = 0 Then
				FNPS2 = 1
			End If
			WS_band3 = (SPPT(Q) - SPPT(Q - 1)) / FNPS2
			JUNK2 = (SPPTA(Q) - SPPTA(Q - 1)) / FNPS2
			R2 = SPPT(Q) - WS_band3 * NPA(Q)
			AA2 = SPPTA(Q) - JUNK2 * NPA(Q)
			SPPT_TOT(K1) = WS_band3 * NPT(K1) + R2
			SPPTA_TOT(K1) = JUNK2 * NPT(K1) + AA2
			K1 = K1 + 1
		Loop

		' Fraction of the way from the lower row's pressure to the upper row's: with PS 2 and 3
		' and a pressure of 2.4 it is 0.4, so levels 80 and 85 blend to 82.
		PS_Band3 = (Sound_Power_Ps_Tempo - Sound_Power_Ps_minus_one) / (Sound_Power_Ps_Tempo - Sound_Power_Ps_Temp)
		Q = 0
		rst_OCTAVES.MoveFirst()
		Do While Not rst_OCTAVES.Eof
			Sound_Power_Lwa_noise_final = SPPT_TOT(Q) - PS_Band3 * (SPPT_TOT(Q) - SPPTA_TOT(Q))
			J123 = 10 * FNL(1 + (1125 / (((3.1416 * rst_OCTAVES("CF")) * GaugeX) * ModFan.DIA)) ^ 1.88)
			Leq(Q) = Sound_Power_Lwa_noise_final + 40 * FNL(ModFan.Nc / 1000) + 70 * FNL(ModFan.DIA / 20) + 10 * FNL(rst_OCTAVES("BW")) - J123
			' Every third band (Q = 2, 5, 8…) is combined with the two before it and rounded half
			' up into slot (Q-2)/3.
			If (Q + 1) / 3 = Int((Q + 1) / 3) Then
				Angle = 10 * FNL(10 ^ (Leq(Q) / 10) + 10 ^ (Leq(Q - 1) / 10) + 10 ^ (Leq(Q - 2) / 10))
				If Angle - Int(Angle) >= 0.5 Then
					OCF = Int(Angle) + 1
				Else
					OCF = Int(Angle)
				End If
				TRS = OCF
				SoundInformationInlet((Q - 2) / 3) = "   " & Str(TRS)
				ModFan.PSWL((Q - 2) / 3) = Str(TRS)
			End If
			Q = Q + 1
			rst_OCTAVES.MoveNext()
		Loop
	End Sub
End Class
