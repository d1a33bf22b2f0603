Module Create

#Region "Create filename and stimulus"
	''' <summary>
	''' Every parameter goes into the name, so equal parameters give equal names; callers rely on
	''' this to reuse existing files.
	''' </summary>
	Function CreateStimFileName(ByRef lCh As Integer, ByRef sPulseRem As Double, ByRef sITD As Double, ByRef sAmp As Double) As String
		CreateStimFileName = My.Application.Info.AssemblyName & "_PR" & TStr(sPulseRem) & _
			"_ITD" & TStr(sITD) & "_Amp" & TStr(sAmp) & "_" & TStr(lCh)
	End Function

	Function CreateStimulus(ByRef lCh As Integer, ByRef sPulseRem As Double, ByRef sITD As Double, ByRef sAmp As Double, ByRef szStimName As String) As String
		Dim sLenStim As Integer
		' The number of pulses is 1000 * gStimLength / gIPI, stored as an Integer; e.g. 1000 * 0.5
		' / 2 gives 250.
		sLenStim = Val(1000 * gStimLength / gIPI)
		Select Case lCh
			Case 0
				gstLeft.szStimFile = szStimName
				gstLeft.freqPar = gfreqParL
				' Offset and fades are turned into whole time-base ticks. The fade values are
				' multiplied by 1000 first and the offset is not, so they are not in the same
				' unit.
				gstLeft.lOffset = Math.Round(glOffsetL / gstLeft.sTimeBase)
				gstLeft.lFadeIn = Math.Round(gsFadeIn * 1000 / gstLeft.sTimeBase)
				gstLeft.lFadeOut = Math.Round(gsFadeOut * 1000 / gstLeft.sTimeBase)
				CreateStimulus = NewStimulus(gstLeft)
				' An empty string means success. Any text is an error message and ends the channel
				' with a prefix added.
				If Len(CreateStimulus) Then GoTo canceled
				frmMain.SetStatus("Stimulus for the left ear.")
				frmMain.SetOutputStatus(lCh, fOutputStatus.osCreating)
				Dim lTmp As Integer = 0
				'Calculate TimeBase-PulsePeriod
				Dim tmpElectrode As New clsSTIMULUS
				With tmpElectrode
					.sAmp = sAmp
					.lElectrode = glElectrodeL
					' Electrode numbers are 1-based, so glElectrodeL must be at least 1 and within
					' freqPar.
					.lRange = gstLeft.freqPar(.lElectrode - 1).lRange
					'Fullrange stimulation
					.lPhDur = gstLeft.freqPar(.lElectrode - 1).lPhDur / gstLeft.sTimeBase
					lTmp = lTmp + .lPhDur
				End With
				'Addition time base 2N+1 pulses
				lTmp = 2 * lTmp + 2
				'Give a warning that the electrodes do not fit in the pulse period.
				If lTmp > Math.Round(gIPI / gstLeft.sTimeBase) Then
					' The default button is No, so pressing Enter cancels the stimulus.
					If MsgBox("The number of electrodes does not fit in the pulse period." & vbCrLf & _
						"The stimulus will be longer than the given stimulus length." & vbCrLf & vbCrLf & _
						"Do you want to continue?", vbExclamation + vbYesNo + vbDefaultButton2, "Left channel") = vbNo Then
						frmMain.SetStatus("Stimulation canceled.")
						CreateStimulus = "Electrodes does not fit in the pulse period."
						GoTo canceled
					End If
				End If
				CreateStimulus = MatlabStimulus("AppendPulseRemPulseTrain", tmpElectrode, sLenStim, Math.Round(gIPI / gstLeft.sTimeBase), Math.Round(sITD / gstLeft.sTimeBase), Math.Round(glOffsetL / gstLeft.sTimeBase), sPulseRem)
				If Len(CreateStimulus) Then GoTo canceled
				'create the stimulus
				CreateStimulus = AssembleStimulus(gblnShowStimulus)
				If Len(CreateStimulus) Then GoTo canceled
				frmMain.SetOutputStatus(0, fOutputStatus.osIdle)
				' The stimulus file name held after assembly is passed back to the caller through
				' ByRef.
				szStimName = gstLeft.szStimFile
				CloseStimulus()
			Case 1
				gstRight.szStimFile = szStimName
				gstRight.freqPar = gfreqParR
				gstRight.lOffset = Math.Round(glOffsetR / gstRight.sTimeBase)
				gstRight.lFadeIn = Math.Round(gsFadeIn * 1000 / gstRight.sTimeBase)
				gstRight.lFadeOut = Math.Round(gsFadeOut * 1000 / gstRight.sTimeBase)
				CreateStimulus = NewStimulus(gstRight)
				If Len(CreateStimulus) Then GoTo canceled
				frmMain.SetStatus("Stimulus for the right ear.")
				frmMain.SetOutputStatus(lCh, fOutputStatus.osCreating)
				Dim lTmp As Integer = 0
				'Calculate TimeBase-PulsePeriod
				Dim tmpelectrodeR As New clsSTIMULUS
				With tmpelectrodeR
					.sAmp = sAmp
					.lElectrode = glElectrodeR
					.lRange = gstRight.freqPar(.lElectrode - 1).lRange
					'Fullrange stimulation
					.lPhDur = gstRight.freqPar(.lElectrode - 1).lPhDur / gstRight.sTimeBase
					lTmp = lTmp + .lPhDur
				End With
				'Addition time base 2N+1 pulses
				lTmp = 2 * lTmp + 2
				'Give a warning that the electrodes do not fit in the pulse period.
				If lTmp > Math.Round(gIPI / gstRight.sTimeBase) Then
					If MsgBox("The number of electrodes does not fit in the pulse period." & vbCrLf & _
						"The stimulus will be longer than the given stimulus length." & vbCrLf & vbCrLf & _
						"Do you want to continue?", vbExclamation + vbYesNo + vbDefaultButton2, "Right channel") = vbNo Then
						frmMain.SetStatus("Stimulation canceled.")
						CreateStimulus = "Electrodes does not fit in the pulse period."
						GoTo canceled
					End If
				End If
				CreateStimulus = MatlabStimulus("AppendPulseRemPulseTrain", tmpelectrodeR, sLenStim, Math.Round(gIPI / gstRight.sTimeBase), Math.Round(sITD / gstRight.sTimeBase), Math.Round(glOffsetR / gstRight.sTimeBase), sPulseRem)
				If Len(CreateStimulus) Then GoTo canceled
				'create the stimulus
				CreateStimulus = AssembleStimulus(gblnShowStimulus)
				If Len(CreateStimulus) Then GoTo canceled
				frmMain.SetOutputStatus(0, fOutputStatus.osIdle)
				szStimName = gstRight.szStimFile
				CloseStimulus()
		End Select
		' A channel other than 0 or 1 creates nothing and still reports success.
		CreateStimulus = ""
		Exit Function

canceled:
		' Adds the function name and channel to the message so the caller can tell which ear
		' failed.
		CreateStimulus = "CreateStimulus, Channel " & TStr(lCh) & ": " & CreateStimulus
	End Function

	''' <summary>
	''' Builds the four files for one row of the item list: the left and right reference stimuli and
	''' the left and right test stimuli. The names come back through ByRef. It returns "" on
	''' success, an error text, "SkipItem" for a row whose level or ITD is out of range, or
	''' "Experiment Canceled".
	''' </summary>
	Function CreateStimSequence(ByVal lRow As Integer, ByRef szLeft As String, ByRef szRight As String, ByRef szLeftref As String, ByRef szRightref As String) As String
		Dim lCh As Integer
		Dim pulserem As Double
		Dim i As Integer
		Dim lNo As Integer
		Dim sAmp(1) As Double
		Dim itd As Double
		Dim szTemp As String
		Dim uDirection As Integer
		Dim lSameRun As Integer
		Dim sStep() As Double
		Dim sThr() As Double
		Dim sMCL() As Double
		Dim lCorrectRun As Integer

		Select Case glExpType
			Case 0
				ReDim sStep(1), sThr(1), sMCL(1)
				lSameRun = 0

				With ItemList
					pulserem = Val(.Item(lRow, "PULSE REMOVAL"))
					sAmp(0) = Val(.Item(lRow, "START AMP L"))
					sAmp(1) = Val(.Item(lRow, "START AMP R"))
					lNo = Val(.Item(lRow, "DEC. RULE"))

					'Set up the start levels
					If Len(.Item(lRow, "AMPS")) = 0 Or Len(.Item(lRow, "RESPONSES")) = 0 Then
						sAmp(0) = Val(.Item(lRow, "START AMP L"))
						sAmp(1) = Val(.Item(lRow, "START AMP R"))
						.Item(lRow, "AMPS") = "[" & sAmp(0).ToString & " " & sAmp(1).ToString & "]"
					Else
						Dim Amps, Responses As String()
						' Splitting "[100 120] [105 125]" on "] [" gives "[100 120" and "105
						' 125]", so only the first and last pieces keep a bracket, which the
						' Replace calls below strip. Each piece must hold two numbers, or Amp(1)
						' is out of range.
						Amps = Split(.Item(lRow, "AMPS"), "] [")
						Responses = Split(.Item(lRow, "RESPONSES"), " ")

						'if the treshold already appeared once..
						If UBound(Amps) > UBound(Responses) Then
							ReDim Preserve Amps(UBound(Responses))
							szTemp = Amps(0)
							If UBound(Amps) > 0 Then
								For i = 1 To UBound(Amps)
									szTemp = szTemp & "] [" & Amps(i)
								Next i
							End If
							' the last kept piece lost its closing bracket to the cut
							.Item(lRow, "AMPS") = szTemp & "]"
						End If
						Dim Amp As String() = Split(Amps(UBound(Amps)), " ")
						sAmp(0) = Val(Amp(0).Replace("[", ""))
						sAmp(1) = Val(Amp(1).Replace("]", ""))


						'Determine the Stepsize of the staircase - starts with the startstep and goes to the endstep
						Dim stepsize As Double = gStepSizeBegin
						'set the stepsize one step higher for each turn back
						If Len(.Item(lRow, "TURNAROUNDS")) > 0 Then
							Dim turns As String() = Split(.Item(lRow, "TURNAROUNDS"), "] ")
							' The step shrinks or grows by gStepSizeFactor per turnaround, counted
							' as pieces of the split, and never goes below gStepSizeEnd; e.g.
							' begin 10, factor 0.5, two turnarounds gives 2.5, raised to an end of
							' 4.
							stepsize = gStepSizeBegin * gStepSizeFactor ^ (UBound(turns) + 1)
							If stepsize < gStepSizeEnd Then stepsize = gStepSizeEnd
						End If

						' The step is a percentage of each ear's THR..MCL range, so the same
						' percentage gives different current steps per ear.
						sStep(0) = ConvertStepSize(stepsize, glElectrodeL, Implant.EARTYPE.LEFT)
						sStep(1) = ConvertStepSize(stepsize, glElectrodeR, Implant.EARTYPE.RIGHT)

						'Set the Amps - increase or decrease dependent of decrease rule and responses
						uDirection = Val(.Item(lRow, "DEC. RULE"))
						'if response is signaled 3 times
						If CDbl(Responses(UBound(Responses))) = uDirection Then
							'Count the level
							For i = -UBound(Responses) To LBound(Responses)
								If CDbl(Responses(-i)) = uDirection Then
									lSameRun = lSameRun + 1
								Else
									Exit For
								End If
							Next i
							'Only decrease the amplitude if it is the 3rd response - or modulo 2
							If lSameRun Mod gUp = 0 Then
								'decrease amplitude
								If uDirection = 0 Then
									sAmp(0) = sAmp(0) - sStep(0)
									sAmp(1) = sAmp(1) - sStep(1)
								ElseIf uDirection = 1 Then
									sAmp(0) = sAmp(0) + sStep(0)
									sAmp(1) = sAmp(1) + sStep(1)
								End If
							End If
						Else
							'increase amplitude
							If uDirection = 0 Then
								sAmp(0) = sAmp(0) + sStep(0)
								sAmp(1) = sAmp(1) + sStep(1)
							ElseIf uDirection = 1 Then
								sAmp(0) = sAmp(0) - sStep(0)
								sAmp(1) = sAmp(1) - sStep(1)
							End If
						End If


						'write new amplitude to the item list
						If UBound(Amps) <= UBound(Responses) Then
							.Item(lRow, "Amps") = .Item(lRow, "AMPS") & " [" & TStr(Math.Round(sAmp(0), 1)) & " " & TStr(Math.Round(sAmp(1), 1)) & "]"
						End If
						.SetOptimalColWidth()
					End If

					sThr(0) = gfreqParL(glElectrodeL - 1).sTHR
					sMCL(0) = gfreqParL(glElectrodeL - 1).sMCL

					sThr(1) = gfreqParR(glElectrodeR - 1).sTHR
					sMCL(1) = gfreqParR(glElectrodeR - 1).sMCL

					'if the amplitudes are out of range, mark the item
					If sAmp(0) < sThr(0) Or sAmp(0) > sMCL(0) Or sAmp(1) < sThr(1) Or sAmp(1) > sMCL(1) Then GoTo AmpOutOfRange
				End With

				'******************************************************************************
				'************************ Amplitude calibration *******************************
				'******************************************************************************

				' check if file exists
				szLeftref = CreateStimFileName(0, 0, 0, glrefAmpL)
				' Reference files have no index suffix and are made only when missing, so one file
				' per amplitude is reused by all rows.
				If CheckStimulationFile(szLeftref) = False Then
					'create the file
					szTemp = CreateStimulus(0, 0, 0, glrefAmpL, szLeftref)
					If Len(szTemp) Then GoTo Error_Label
				End If

				' check if file exists
				szRightref = CreateStimFileName(1, 0, 0, glrefAmpR)
				If CheckStimulationFile(szRightref) = False Then
					'create the file
					szTemp = CreateStimulus(1, 0, 0, glrefAmpR, szRightref)
					If Len(szTemp) Then GoTo Error_Label
				End If

				'******************************************************************************
				'************************ Test stimuli ****************************************
				'******************************************************************************

				'set label to the current test level
				'check if file exists, if not create it.
				'start with StimulusName_0000
				'iStep represents the current file which is created
				Dim iStep As Integer = -1
				' Counts up from _0000 to the first unused name, so every call writes a new file,
				' even for the same parameters.
				Do
					iStep = iStep + 1
					szLeft = CreateStimFileName(0, pulserem, 0, sAmp(0)) & "_" & iStep.ToString("0000")
				Loop While CheckStimulationFile(szLeft) = True

				'create the file
				szTemp = CreateStimulus(0, pulserem, 0, sAmp(0), szLeft)
				If Len(szTemp) Then GoTo Error_Label

				'set label to the current test level
				'check if file exists, if not create it.
				'start with StimulusName_0000
				'iStep represents the current file which is created
				iStep = -1
				Do
					iStep = iStep + 1
					szRight = CreateStimFileName(1, pulserem, 0, sAmp(1)) & "_" & iStep.ToString("0000")
				Loop While CheckStimulationFile(szRight) = True

				'create the file
				szTemp = CreateStimulus(1, pulserem, 0, sAmp(1), szRight)
				If Len(szTemp) Then GoTo Error_Label
			Case 1
				'Set up the start levels
				lCorrectRun = 0
				itd = 0.0#

				With ItemList


					pulserem = Val(.Item(lRow, "PULSE REMOVAL"))
					sAmp(0) = Val(.Item(lRow, "AMP L"))
					sAmp(1) = Val(.Item(lRow, "AMP R"))

					'if no start ITD is set - start with the start ITD value
					If Len(.Item(lRow, "ALL ITDS")) = 0 Or Len(.Item(lRow, "CORRECT")) = 0 Then
						itd = gStartITD
						.Item(lRow, "ALL ITDS") = itd
					Else
						Dim itds As String() = Split(.Item(lRow, "ALL ITDS"), " ")
						Dim correct As String() = Split(.Item(lRow, "CORRECT"), " ")
						'if the treshold already appeared once..
						If UBound(itds) > UBound(correct) Then
							ReDim Preserve itds(UBound(correct))
							szTemp = itds(0)
							If UBound(itds) > 0 Then
								For i = 1 To UBound(itds)
									szTemp = szTemp & " " & itds(i)
								Next i
							End If
							.Item(lRow, "ALL ITDS") = szTemp
						End If
						itd = Val(itds(UBound(itds)))


						'Determine the Stepsize of the staircase - starts with the startstep and goes to the endstep
						Dim stepsize As Double = gStepSizeBegin
						'set the stepsize one step higher for each turn back
						If Len(.Item(lRow, "TURNAROUNDS")) > 0 Then
							Dim turns As String() = Split(.Item(lRow, "TURNAROUNDS"), " ")
							stepsize = gStepSizeBegin * gStepSizeFactor ^ (UBound(turns) + 1)
							If stepsize < gStepSizeEnd Then stepsize = gStepSizeEnd
						End If

						'Set the ITD - increase or decrease dependent of decrease rule and responses
						'if response is signaled 3 times
						If Val(correct(UBound(correct))) = 1 Then
							'Count the level
							For i = -UBound(correct) To LBound(correct)
								If Val(correct(-i)) = 1 Then
									lCorrectRun = lCorrectRun + 1
								Else
									Exit For
								End If
							Next i
							'Only decrease the ITD if it is the 3rd response - or modulo 2
							If lCorrectRun Mod gUp = 0 Then
								'decrease ITD
								itd = itd - stepsize
							End If
						Else
							'increase ITD
							itd = itd + stepsize
						End If

						' ITD is kept at zero or above; only the upper limit, gTerminateITD, ends
						' the row.
						If itd < 0.0# Then itd = 0.0#

						'write new ITD to the item list
						If UBound(itds) <= UBound(correct) Then
							.Item(lRow, "ALL ITDS") = .Item(lRow, "ALL ITDS") & " " & TStr(itd)
						End If
						.SetOptimalColWidth()
					End If

					'if the ITD is out of range, mark the item
					If itd > gTerminateITD Then GoTo ItdOutOfRange
				End With


				'******************************************************************************
				'************************ Test stimuli ****************************************
				'******************************************************************************

				If pulserem = 0 Then
					' Without pulse removal the unsuffixed name is reused once it exists; with
					' pulse removal a new indexed file is always made.
					szLeftref = CreateStimFileName(0, pulserem, 0, sAmp(0))
					If CheckStimulationFile(szLeftref) = False Then
						'create the file
						szTemp = CreateStimulus(0, pulserem, 0, sAmp(0), szLeftref)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					'set label to the current test level
					'check if file exists, if not create it.
					'start with StimulusName_0000
					'iStep represents the current file which is created
					Dim iStep As Integer = -1
					Do
						iStep = iStep + 1
						szLeftref = CreateStimFileName(0, pulserem, 0, sAmp(0)) & "_" & iStep.ToString("0000")
					Loop While CheckStimulationFile(szLeftref) = True

					'create the file
					szTemp = CreateStimulus(0, pulserem, 0, sAmp(0), szLeftref)
					If Len(szTemp) Then GoTo Error_Label
				End If
				If pulserem = 0 Then
					szRightref = CreateStimFileName(1, pulserem, 0, sAmp(1))
					If CheckStimulationFile(szRightref) = False Then
						'create the file
						szTemp = CreateStimulus(1, pulserem, 0, sAmp(1), szRightref)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					'set label to the current test level
					'check if file exists, if not create it.
					'start with StimulusName_0000
					'iStep represents the current file which is created
					Dim iStep As Integer = -1
					Do
						iStep = iStep + 1
						szRightref = CreateStimFileName(1, pulserem, 0, sAmp(1)) & "_" & iStep.ToString("0000")
					Loop While CheckStimulationFile(szRightref) = True

					'create the file
					szTemp = CreateStimulus(1, pulserem, 0, sAmp(1), szRightref)
					If Len(szTemp) Then GoTo Error_Label
				End If

				If pulserem = 0 Then
					szLeft = CreateStimFileName(0, pulserem, itd, sAmp(0))
					If CheckStimulationFile(szLeft) = False Then
						'create the file
						szTemp = CreateStimulus(0, pulserem, itd, sAmp(0), szLeft)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					'set label to the current test level
					'check if file exists, if not create it.
					'start with StimulusName_0000
					'iStep represents the current file which is created
					Dim iStep As Integer = -1
					Do
						iStep = iStep + 1
						szLeft = CreateStimFileName(0, pulserem, itd, sAmp(0)) & "_" & iStep.ToString("0000")
					Loop While CheckStimulationFile(szLeft) = True

					'create the file
					szTemp = CreateStimulus(0, pulserem, itd, sAmp(0), szLeft)
					If Len(szTemp) Then GoTo Error_Label
				End If

				If pulserem = 0 Then
					szRight = CreateStimFileName(1, pulserem, itd, sAmp(1))
					If CheckStimulationFile(szRight) = False Then
						'create the file
						szTemp = CreateStimulus(1, pulserem, itd, sAmp(1), szRight)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					'set label to the current test level
					'check if file exists, if not create it.
					'start with StimulusName_0000
					'iStep represents the current file which is created
					Dim iStep As Integer = -1
					Do
						iStep = iStep + 1
						szRight = CreateStimFileName(1, pulserem, itd, sAmp(1)) & "_" & iStep.ToString("0000")
					Loop While CheckStimulationFile(szRight) = True

					'create the file
					szTemp = CreateStimulus(1, pulserem, itd, sAmp(1), szRight)
					If Len(szTemp) Then GoTo Error_Label
				End If

				'Case 2M1I - all ITDS
			Case 2
				With ItemList
					pulserem = Val(.Item(lRow, "PULSE REMOVAL"))
					itd = Val(.Item(lRow, "ITD"))
					sAmp(0) = Val(.Item(lRow, "AMP L"))
					sAmp(1) = Val(.Item(lRow, "AMP R"))
					lCh = Val(.Item(lRow, "CHANNEL"))
				End With

				If pulserem = 0 Then
					szLeftref = CreateStimFileName(0, pulserem, 0, sAmp(0))
					If CheckStimulationFile(szLeftref) = False Then
						'create the file
						szTemp = CreateStimulus(0, pulserem, 0, sAmp(0), szLeftref)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					'set label to the current test level
					'check if file exists, if not create it.
					'start with StimulusName_0000
					'iStep represents the current file which is created
					Dim iStep As Integer = -1
					Do
						iStep = iStep + 1
						szLeftref = CreateStimFileName(0, pulserem, 0, sAmp(0)) & "_" & iStep.ToString("0000")
					Loop While CheckStimulationFile(szLeftref) = True

					'create the file
					szTemp = CreateStimulus(0, pulserem, 0, sAmp(0), szLeftref)
					If Len(szTemp) Then GoTo Error_Label
				End If
				If pulserem = 0 Then
					szRightref = CreateStimFileName(1, pulserem, 0, sAmp(1))
					If CheckStimulationFile(szRightref) = False Then
						'create the file
						szTemp = CreateStimulus(1, pulserem, 0, sAmp(1), szRightref)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					'set label to the current test level
					'check if file exists, if not create it.
					'start with StimulusName_0000
					'iStep represents the current file which is created
					Dim iStep As Integer = -1
					Do
						iStep = iStep + 1
						szRightref = CreateStimFileName(1, pulserem, 0, sAmp(1)) & "_" & iStep.ToString("0000")
					Loop While CheckStimulationFile(szRightref) = True

					'create the file
					szTemp = CreateStimulus(1, pulserem, 0, sAmp(1), szRightref)
					If Len(szTemp) Then GoTo Error_Label
				End If

				' Only the channel named in CHANNEL gets the ITD; the other ear reuses its
				' reference file. A CHANNEL other than 0 or 1 makes both sides reference stimuli.
				If lCh = 0 Then
					If pulserem = 0 Then
						szLeft = CreateStimFileName(lCh, pulserem, itd, sAmp(0))
						If CheckStimulationFile(szLeft) = False Then
							'create the file
							szTemp = CreateStimulus(lCh, pulserem, itd, sAmp(0), szLeft)
							If Len(szTemp) Then GoTo Error_Label
						End If
					Else
						'set label to the current test level
						'check if file exists, if not create it.
						'start with StimulusName_0000
						'iStep represents the current file which is created
						Dim iStep As Integer = -1
						Do
							iStep = iStep + 1
							szLeft = CreateStimFileName(lCh, pulserem, itd, sAmp(0)) & "_" & iStep.ToString("0000")
						Loop While CheckStimulationFile(szLeft) = True

						'create the file
						szTemp = CreateStimulus(lCh, pulserem, itd, sAmp(0), szLeft)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					szLeft = szLeftref
				End If

				If lCh = 1 Then
					If pulserem = 0 Then
						szRight = CreateStimFileName(lCh, pulserem, itd, sAmp(1))
						If CheckStimulationFile(szRight) = False Then
							'create the file
							szTemp = CreateStimulus(lCh, pulserem, itd, sAmp(1), szRight)
							If Len(szTemp) Then GoTo Error_Label
						End If
					Else
						'set label to the current test level
						'check if file exists, if not create it.
						'start with StimulusName_0000
						'iStep represents the current file which is created
						Dim iStep As Integer = -1
						Do
							iStep = iStep + 1
							szRight = CreateStimFileName(lCh, pulserem, itd, sAmp(1)) & "_" & iStep.ToString("0000")
						Loop While CheckStimulationFile(szRight) = True

						'create the file
						szTemp = CreateStimulus(lCh, pulserem, itd, sAmp(1), szRight)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					szRight = szRightref
				End If

				'Case 2M1I_EachEar
			Case 3
				With ItemList
					pulserem = Val(.Item(lRow, "PULSE REMOVAL"))
					itd = Val(.Item(lRow, "ITD"))
					sAmp(0) = Val(.Item(lRow, "AMP L"))
					sAmp(1) = Val(.Item(lRow, "AMP R"))
					lCh = Val(.Item(lRow, "CHANNEL"))
				End With

				If pulserem = 0 Then
					szLeftref = CreateStimFileName(0, pulserem, 0, sAmp(0))
					If CheckStimulationFile(szLeftref) = False Then
						'create the file
						szTemp = CreateStimulus(0, pulserem, 0, sAmp(0), szLeftref)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					'set label to the current test level
					'check if file exists, if not create it.
					'start with StimulusName_0000
					'iStep represents the current file which is created
					Dim iStep As Integer = -1
					Do
						iStep = iStep + 1
						szLeftref = CreateStimFileName(0, pulserem, 0, sAmp(0)) & "_" & iStep.ToString("0000")
					Loop While CheckStimulationFile(szLeftref) = True

					'create the file
					szTemp = CreateStimulus(0, pulserem, 0, sAmp(0), szLeftref)
					If Len(szTemp) Then GoTo Error_Label
				End If
				If pulserem = 0 Then
					szRightref = CreateStimFileName(1, pulserem, 0, sAmp(1))
					If CheckStimulationFile(szRightref) = False Then
						'create the file
						szTemp = CreateStimulus(1, pulserem, 0, sAmp(1), szRightref)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					'set label to the current test level
					'check if file exists, if not create it.
					'start with StimulusName_0000
					'iStep represents the current file which is created
					Dim iStep As Integer = -1
					Do
						iStep = iStep + 1
						szRightref = CreateStimFileName(1, pulserem, 0, sAmp(1)) & "_" & iStep.ToString("0000")
					Loop While CheckStimulationFile(szRightref) = True

					'create the file
					szTemp = CreateStimulus(1, pulserem, 0, sAmp(1), szRightref)
					If Len(szTemp) Then GoTo Error_Label
				End If

				' The channel named in CHANNEL gets amplitude minus gILD and the ITD, and the
				' other ear gets amplitude plus gILD with no ITD; e.g. amp 150, ILD 5 and channel
				' 0 give left 145 with the ITD and right 155. These levels are not checked against
				' THR or MCL.
				If lCh = 0 Then
					If pulserem = 0 Then
						szLeft = CreateStimFileName(lCh, pulserem, itd, (sAmp(0) - gILD))
						If CheckStimulationFile(szLeft) = False Then
							'create the file
							szTemp = CreateStimulus(lCh, pulserem, itd, (sAmp(0) - gILD), szLeft)
							If Len(szTemp) Then GoTo Error_Label
						End If
					Else
						'set label to the current test level
						'check if file exists, if not create it.
						'start with StimulusName_0000
						'iStep represents the current file which is created
						Dim iStep As Integer = -1
						Do
							iStep = iStep + 1
							szLeft = CreateStimFileName(lCh, pulserem, itd, (sAmp(0) - gILD)) & "_" & iStep.ToString("0000")
						Loop While CheckStimulationFile(szLeft) = True

						'create the file
						szTemp = CreateStimulus(lCh, pulserem, itd, (sAmp(0) - gILD), szLeft)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					If pulserem = 0 Then
						szLeft = CreateStimFileName(0, pulserem, 0, (sAmp(0) + gILD))
						If CheckStimulationFile(szLeft) = False Then
							'create the file
							szTemp = CreateStimulus(0, pulserem, 0, (sAmp(0) + gILD), szLeft)
							If Len(szTemp) Then GoTo Error_Label
						End If
					Else
						'set label to the current test level
						'check if file exists, if not create it.
						'start with StimulusName_0000
						'iStep represents the current file which is created
						Dim iStep As Integer = -1
						Do
							iStep = iStep + 1
							szLeft = CreateStimFileName(0, pulserem, 0, (sAmp(0) + gILD)) & "_" & iStep.ToString("0000")
						Loop While CheckStimulationFile(szLeft) = True

						'create the file
						szTemp = CreateStimulus(0, pulserem, 0, (sAmp(0) + gILD), szLeft)
						If Len(szTemp) Then GoTo Error_Label
					End If
				End If

				If lCh = 1 Then
					If pulserem = 0 Then
						szRight = CreateStimFileName(lCh, pulserem, itd, (sAmp(1) - gILD))
						If CheckStimulationFile(szRight) = False Then
							'create the file
							szTemp = CreateStimulus(lCh, pulserem, itd, (sAmp(1) - gILD), szRight)
							If Len(szTemp) Then GoTo Error_Label
						End If
					Else
						'set label to the current test level
						'check if file exists, if not create it.
						'start with StimulusName_0000
						'iStep represents the current file which is created
						Dim iStep As Integer = -1
						Do
							iStep = iStep + 1
							szRight = CreateStimFileName(lCh, pulserem, itd, (sAmp(1) - gILD)) & "_" & iStep.ToString("0000")
						Loop While CheckStimulationFile(szRight) = True

						'create the file
						szTemp = CreateStimulus(lCh, pulserem, itd, (sAmp(1) - gILD), szRight)
						If Len(szTemp) Then GoTo Error_Label
					End If
				Else
					If pulserem = 0 Then
						szRight = CreateStimFileName(1, pulserem, 0, (sAmp(1) + gILD))
						If CheckStimulationFile(szRight) = False Then
							'create the file
							szTemp = CreateStimulus(1, pulserem, 0, (sAmp(1) + gILD), szRight)
							If Len(szTemp) Then GoTo Error_Label
						End If
					Else
						'set label to the current test level
						'check if file exists, if not create it.
						'start with StimulusName_0000
						'iStep represents the current file which is created
						Dim iStep As Integer = -1
						Do
							iStep = iStep + 1
							szRight = CreateStimFileName(1, pulserem, 0, (sAmp(1) + gILD)) & "_" & iStep.ToString("0000")
						Loop While CheckStimulationFile(szRight) = True

						'create the file
						szTemp = CreateStimulus(1, pulserem, 0, (sAmp(1) + gILD), szRight)
						If Len(szTemp) Then GoTo Error_Label
					End If
				End If
		End Select

		CreateStimSequence = ""
		Exit Function

Error_Label:
		CreateStimSequence = szTemp
		Exit Function

' An out-of-range row clears its THR and STD results and is set to FinishedError, so the run moves
' on to the next item.
AmpOutOfRange:
		ItemList.Item(lRow, "DESCRIPTION") = "!!! WARNING: Level(s) out of Range!!! " & ItemList.Item(lRow, "DESCRIPTION")
		GoTo default_err

ItdOutOfRange:
		ItemList.Item(lRow, "DESCRIPTION") = "!!! WARNING: ITD out of Range!!! " & ItemList.Item(lRow, "DESCRIPTION")

default_err:
		'Reset and font color
		With ItemList
			.Item(lRow, "THR") = ""
			.Item(lRow, "STD") = ""
			.ItemStatus(lRow, "") = clsItemList.Status.FinishedError
			.SetOptimalColWidth()
		End With
		'update the dialog
		frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black)
		' The global cancel flag takes priority over skipping the item.
		If gblnCancel Then
			CreateStimSequence = "Experiment Canceled"
		Else
			If i = 258 Then
				CreateStimSequence = "Experiment Canceled"
			Else
				CreateStimSequence = "SkipItem"
			End If
		End If
	End Function

	''' <summary>
	''' lElectrode is 1-based. An Ear other than LEFT or RIGHT leaves THR and MCL at 0, so the step
	''' is 0.
	''' </summary>
	Private Function ConvertStepSize(ByVal sStepDR As Double, ByVal lElectrode As Long, ByVal Ear As Implant.EARTYPE) As Double
		Dim sTHR As Double
		Dim sMCL As Double

		Select Case Ear
			Case Implant.EARTYPE.LEFT
				sTHR = gfreqParL(lElectrode - 1).sTHR
				sMCL = gfreqParL(lElectrode - 1).sMCL
			Case Implant.EARTYPE.RIGHT
				sTHR = gfreqParR(lElectrode - 1).sTHR
				sMCL = gfreqParR(lElectrode - 1).sMCL
		End Select

		' Percent of the THR..MCL range, rounded to whole units with banker's rounding; e.g. step
		' 10 on 100..200 gives 10, and step 5 on a range of 50 gives 2.5, which rounds to 2.
		ConvertStepSize = Math.Round(sStepDR * (sMCL - sTHR) / 100)
	End Function
#End Region
End Module
