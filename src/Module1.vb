Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The fields from nlay to vals are set by SPECCON and read by makeM, the, psi, gam, lam and e.
''' Those helpers give meaningful results only within a SPECCON call.
''' </summary>
Module Module1
    Private tiny As Double
    Private MCM_, PivotMax As Double
    Private N As Integer
    Private rows_max, r1 As Integer
    Private col_max, c1, k As Integer
    Private nm As Object
    Private nlay, nlayzero As Integer
    Private dTv, dTh, dT As Double
    Private drn As Integer
    Private Zs(20) As Double
    Private kvs(20), mvs(20), ets(20) As Double
    Private tc As Double
    Private eigs As Integer
    Private m() As Double
    Private mp, mm As Double(,)
    Private vals() As Double

    ''' <summary>
    ''' Reads input.txt and writes sett.txt and epp.txt in the current directory. The fixed bounds
    ''' limit a run to 20 layers, 401 sublayers and 39 output times per stage. Tokens are
    ''' whitespace-separated, and the lines must come in the order read below.
    ''' </summary>
    Sub Main()
        ' layer input
        Dim thick(19) As Double
        Dim nSub(19) As Integer
        Dim unitWt(19) As Double
        Dim unitWtWater As Double
        Dim ocr(19) As Double
        Dim specVol(19) As Double
        Dim refTime(19) As Double
        Dim times(38) As Double

        ' layer values copied to each sublayer
        Dim subOcr(400) As Double
        Dim subSpecVol(400) As Double
        Dim subRefTime(400) As Double
        Dim subUnitWt(400) As Double
        Dim subUnitWtWater(400) As Double
        Dim layerMv(19) As Double

        ' load stages
        Dim priorLoad(3) As Double
        Dim rampTime(3) As Double
        Dim endTime(3) As Double
        Dim loadInc(3) As Double
        Dim startTime(3) As Double

        Dim mvT(38, 20) As Double
        Dim kvLayer(20) As Double
        Dim khLayer(20) As Double
        Dim kVert(20) As Double
        Dim kHoriz(20) As Double
        Dim creepIdx(20) As Double
        Dim kappa(20) As Double
        Dim lambda(20) As Double
        Dim mvByStage(20, 3) As Double
        Dim subCreepIdx(400) As Double
        Dim subKappa(400) As Double
        Dim subLambda(400) As Double
        Dim numEigs, ix, jx, subIdx, tIdx, nStages As Integer
        Dim subThick(400) As Double

        ' stresses, strains and settlements of the sublayers
        Dim sigEq(38, 400) As Double
        Dim sigPc(38, 400) As Double
        Dim sigV0(38, 400) As Double
        Dim sigFinal(38, 400) As Double
        Dim sigPcEnd(38, 400) As Double
        Dim creepAge(38, 400) As Double
        Dim subSettle(38, 400) As Double
        Dim creepSetA(38, 400) As Double
        Dim creepSetB(38, 400) As Double
        Dim layerSettle(38, 20) As Double
        Dim totSettle(116, 3) As Double
        Dim strainStart(38, 400) As Double
        Dim strainEnd(38, 400) As Double
        Dim strainHist(400, 3) As Double
        Dim strainHistEnd(400, 3) As Double
        Dim prevStrain(400) As Double
        Dim prevStrainEnd(400) As Double
        Dim instSettle(38, 19) As Double
        Dim creepLayer(38, 19) As Double
        Dim sumSettle As Double
        Dim creepSettle(38, 400) As Double
        Dim strainInst(38, 400) As Double
        Dim sigStart(38, 400) As Double
        Dim loadAt(40) As Double
        Dim creepTa(38, 400) As Double
        Dim creepTb(38, 400) As Double
        Dim creepSa(38, 400) As Double
        Dim creepSb(38, 400) As Double
        Dim porePress(38, 20) As Double
        Dim consolDeg(38, 20) As Double
        Dim consolDegNew(38, 20) As Double
        Dim creepEop(38, 400) As Double
        Dim sumCreep, sumInst As Double

        ' drains and consolidation
        Dim infRadius(20) As Double
        Dim smearRadius(20) As Double
        Dim chCoef(20) As Double
        Dim poreAccum(38, 20) As Double
        Dim porePrev(38, 20) As Double
        Dim eopTime(20) As Double
        Dim eopTime98(20) As Double
        Dim creepExcess(38, 400) As Double
        Dim creepWeight, creepExp As Double
        Dim stageCreep(38, 20) As Double
        Dim stageInst(38, 20) As Double
        Dim lastCreep(2, 20) As Double
        Dim lastInst(2, 20) As Double
        Dim partSettle1(,) As Double
        Dim partSettle2(116, 3) As Double
        Dim partSettle3(116, 3) As Double
        Dim lyr As Integer
        Dim speccOut(,), speccRaw(,) As Double
        Dim cvCoef, chScaled As Double
        Dim drainSpacing(9) As Double
        Dim drainRadius(9) As Double
        Dim smearRatio(9) As Double
        Dim permRatio(9) As Double
        Dim outDepth(40) As Double
        Dim depthLimit(40) As Double
        Dim nRatio(9) As Double
        Dim khkv(9) As Double
        Dim muDrain(9) As Double
        Dim kvRatio(9) As Double
        Dim mvRatio(9) As Double
        Dim chRatio(9) As Double
        Dim stage, nLayers As Integer
        Dim drainFlag(9) As Integer
        Dim patternFlag(9) As Integer
        Dim smearType(9) As Integer
        Dim drainType As Integer
        Dim poreZero(40, 10) As Double
        Dim consolDegZero(40, 10) As Double

        ' results
        Dim totSum(117) As Double
        Dim partSum1(117) As Double
        Dim partSum2(117) As Double
        Dim partSum3(117) As Double
        Dim sum1, sum2, sum3 As Double
        Dim poreD1(117, 10) As Double
        Dim poreD2(117, 10) As Double
        Dim poreD1Sum(), poreD2Sum() As Double
        Dim totalSub, nOut, nLimits, nSegs, nTimes As Integer
        Dim ocrType(40) As Integer
        Dim segBounds(40) As Double
        Dim layerTop(40) As Double
        Dim totalThick As Double
        Dim segOffset As Integer
        Dim lastOut As Integer
        Dim found As Boolean

        Dim line As String
        Dim parts() As String
        Dim folder As String = Directory.GetCurrentDirectory()
        ' Each section below reads whole lines in a fixed order. A line with too few tokens throws
        ' when a missing token is indexed.
        Dim reader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(folder & "\input.txt")
        Dim settWriter As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(folder & "\sett.txt", False, System.Text.Encoding.ASCII)
        Dim eppWriter As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(folder & "\epp.txt", False, System.Text.Encoding.ASCII)

        ' number of layers and creep weighting
        line = reader.ReadLine()
        parts = Regex.Split(line.Trim(), "\s+")
        nLayers = Convert.ToInt32(parts(0))
        creepWeight = Convert.ToDouble(parts(1))
        creepExp = Convert.ToDouble(parts(2))

        ReDim thick(nLayers - 1)
        ReDim nSub(nLayers)
        ReDim unitWt(nLayers)
        ReDim ocrType(nLayers)
        ReDim ocr(nLayers)
        ReDim specVol(nLayers)
        ReDim refTime(nLayers)
        ReDim kappa(nLayers)
        ReDim lambda(nLayers)
        ReDim kVert(nLayers)
        ReDim kHoriz(nLayers)
        ReDim creepIdx(nLayers)
        ReDim drainSpacing(nLayers)
        ReDim drainRadius(nLayers)
        ReDim smearRatio(nLayers)
        ReDim permRatio(nLayers)
        ReDim drainFlag(nLayers)
        ReDim patternFlag(nLayers)
        ReDim smearType(nLayers)
        ReDim layerTop(nLayers)
        ReDim nRatio(nLayers - 1), khkv(nLayers - 1), muDrain(nLayers - 1), kvRatio(nLayers - 1), mvRatio(nLayers - 1), chRatio(nLayers - 1)

        totalSub = 0
        Dim segDrn() As Integer
        Dim outTime() As Object

        ' layer geometry and state
        For ix = 0 To nLayers - 1
            line = reader.ReadLine()
            parts = Regex.Split(line.Trim(), "\s+")
            thick(ix) = Convert.ToDouble(parts(0))
            nSub(ix) = Convert.ToInt32(parts(1))
            unitWt(ix) = Convert.ToDouble(parts(2))
            ocrType(ix) = CInt(Convert.ToDouble(parts(3)))
            ocr(ix) = Convert.ToDouble(parts(4))
            specVol(ix) = Convert.ToDouble(parts(5))
            refTime(ix) = Convert.ToDouble(parts(6))
            totalThick += thick(ix)
            totalSub = totalSub + nSub(ix)
        Next

        ' soil parameters
        For ix = 0 To nLayers - 1
            line = reader.ReadLine()
            parts = Regex.Split(line.Trim(), "\s+")
            kappa(ix) = Convert.ToDouble(parts(0))
            lambda(ix) = Convert.ToDouble(parts(1))
            kVert(ix) = Convert.ToDouble(parts(2))
            kHoriz(ix) = Convert.ToDouble(parts(3))
            creepIdx(ix) = Convert.ToDouble(parts(4))
        Next

        ' load stages
        line = reader.ReadLine()
        parts = Regex.Split(line.Trim(), "\s+")
        nStages = Convert.ToInt32(parts(0))
        ReDim priorLoad(nStages)
        ReDim rampTime(nStages)
        ReDim endTime(nStages)
        ReDim loadInc(nStages)
        ReDim startTime(nStages)
        ReDim mvByStage(nLayers, nStages)
        For ix = 0 To nStages - 1
            line = reader.ReadLine()
            parts = Regex.Split(line.Trim(), "\s+")
            priorLoad(ix) = Convert.ToDouble(parts(0))
            rampTime(ix) = Convert.ToDouble(parts(1))
            endTime(ix) = Convert.ToDouble(parts(2))
            loadInc(ix) = Convert.ToDouble(parts(3))
            startTime(ix) = Convert.ToDouble(parts(4))
        Next

        ' solver settings
        line = reader.ReadLine()
        parts = Regex.Split(line.Trim(), "\s+")
        numEigs = CInt(Convert.ToDouble(parts(0)))
        drainType = Convert.ToInt32(parts(1))
        unitWtWater = Convert.ToDouble(parts(2))

        ' vertical drains
        For ix = 0 To nLayers - 1
            line = reader.ReadLine()
            parts = Regex.Split(line.Trim(), "\s+")
            drainSpacing(ix) = Convert.ToDouble(parts(0))
            drainRadius(ix) = Convert.ToDouble(parts(1))
            smearRatio(ix) = Convert.ToDouble(parts(2))
            permRatio(ix) = Convert.ToDouble(parts(3))
            drainFlag(ix) = CInt(Convert.ToDouble(parts(4)))
            patternFlag(ix) = CInt(Convert.ToDouble(parts(5)))
            smearType(ix) = CInt(Convert.ToDouble(parts(6)))
        Next

        ' output depths
        line = reader.ReadLine()
        parts = Regex.Split(line.Trim(), "\s+")
        nOut = Convert.ToInt32(parts(0))
        ReDim outDepth(nOut - 1)
        line = reader.ReadLine()
        parts = Regex.Split(line.Trim(), "\s+")
        For ix = 0 To nOut - 1
            outDepth(ix) = Convert.ToDouble(parts(ix))
        Next

        ' layer limits of the partial settlements
        line = reader.ReadLine()
        parts = Regex.Split(line.Trim(), "\s+")
        nLimits = Convert.ToInt32(parts(0))
        ReDim depthLimit(nLimits - 1)
        line = reader.ReadLine()
        parts = Regex.Split(line.Trim(), "\s+")
        For ix = 0 To nLimits - 1
            depthLimit(ix) = Convert.ToDouble(parts(ix))
        Next

        ' drainage segments
        line = reader.ReadLine()
        parts = Regex.Split(line.Trim(), "\s+")
        nSegs = Convert.ToInt32(parts(0))
        ReDim segBounds(2 * nSegs + 1)
        ReDim segDrn(nSegs)
        If nSegs <> 0 Then
            line = reader.ReadLine()
            parts = Regex.Split(line.Trim(), "\s+")
            For ix = 0 To 2 * (nSegs + 1) - 1
                segBounds(ix) = Convert.ToDouble(parts(ix))
            Next
        End If

        ' 39 must stay in step with the literal index 7 and the 31 steps after it below, the array
        ' sizes declared above, and out_Ts(39) in SPECCON.
        nTimes = 39
        ReDim loadAt(nTimes + 1)
        ReDim prevStrain(totalSub)
        ReDim prevStrainEnd(totalSub)
        ReDim strainHist(totalSub, nStages)
        ReDim strainHistEnd(totalSub, nStages)
        ReDim chCoef(nLayers)
        ReDim poreZero(nTimes + 1, nLayers)
        ReDim consolDegZero(nTimes + 1, nLayers)
        ReDim lastCreep(nStages, nLayers)
        ReDim lastInst(nStages, nLayers)
        ReDim totSum(nTimes * nStages)
        ReDim partSum1(nTimes * nStages)
        ReDim partSum2(nTimes * nStages)
        ReDim partSum3(nTimes * nStages)
        ReDim poreD1((nTimes + 1) * nStages + 1, nStages)
        ReDim poreD2((nTimes + 1) * nStages + 1, nStages)
        ReDim totSettle((nTimes + 1) * nStages + 1, nStages)
        ReDim partSettle1((nTimes + 1) * nStages + 1, nStages)
        ReDim partSettle2((nTimes + 1) * nStages + 1, nStages)
        ReDim partSettle3((nTimes + 1) * nStages + 1, nStages)
        ReDim creepSetA(nTimes, totalSub)
        ReDim creepSetB(nTimes, totalSub)
        ReDim layerSettle(nTimes, totalSub)
        ReDim creepTb(nTimes, totalSub)
        ReDim creepTa(nTimes, totalSub)
        ReDim creepSa(nTimes, totalSub)
        ReDim creepSb(nTimes, totalSub)
        ReDim poreD1Sum((nTimes + 1) * nStages + 1)
        ReDim poreD2Sum((nTimes + 1) * nStages + 1)
        ReDim outTime((nTimes + 1) * nStages + 1)

        Dim loadStage As Integer
        Dim appendFlag, lastLayer, firstOut, segCount As Integer
        Dim segThk(), segKv(), segCh(), segMv(), segDepth() As Double

        ' Each load stage replays every earlier stage over the current stage's time window. That
        ' window's rows collect one contribution per stage, and the contributions are summed at
        ' the end.
        For loadStage = 0 To nStages - 1
            For stage = 0 To loadStage

                ' output times and applied load
                For tIdx = 0 To nTimes - 1
                    ' On its own stage the window starts at 0.001. An earlier stage sees the same
                    ' window shifted by the gap between the two start times.
                    If loadStage = stage Then
                        times(0) = 0.001
                        times(7) = Max(rampTime(loadStage), times(0))
                        times(nTimes - 1) = endTime(loadStage)
                    Else
                        times(0) = 0.001 + startTime(loadStage) - startTime(stage)
                        times(7) = Max(rampTime(loadStage) + startTime(loadStage) - startTime(stage), times(0))
                        times(nTimes - 1) = endTime(loadStage) + startTime(loadStage) - startTime(stage)
                    End If
                    ' times(0), times(7) and times(nTimes − 1) are reset on every pass. The others
                    ' are filled in index order, so times(tIdx − 1) is already set. With ramp 0.5
                    ' and end 10 there are 7 steps of about 0.0713 up to 0.5, then 31 steps of
                    ' 9.5/31 ≈ 0.306.
                    If tIdx < 7 And tIdx > 0 Then
                        times(tIdx) = times(tIdx - 1) + (times(7) - times(0)) / 7
                    ElseIf tIdx > 7 And tIdx < nTimes - 1 Then
                        times(tIdx) = times(tIdx - 1) + (times(nTimes - 1) - times(7)) / 31
                    End If
                    ' The load ramps linearly to loadInc(stage) at rampTime(stage) and stays
                    ' constant after. With rampTime 0 the test is false at every positive time, so
                    ' the full load applies from the start.
                    If times(tIdx) < rampTime(stage) Then
                        loadAt(tIdx) = times(tIdx) / rampTime(stage) * loadInc(stage)
                    Else
                        loadAt(tIdx) = loadInc(stage)
                    End If
                Next

                ' strains left by the previous stage
                If stage = 0 Then
                    ' Stage 0 starts from zero strain. Later stages start from the strains stored
                    ' at the end of the previous stage, in strainHist(·, stage).
                    For idx As Integer = 0 To prevStrain.Length - 1
                        prevStrain(idx) = 0
                    Next
                    For idx As Integer = 0 To prevStrainEnd.Length - 1
                        prevStrainEnd(idx) = 0
                    Next
                Else
                    For idx As Integer = 0 To prevStrain.Length - 1
                        prevStrain(idx) = strainHist(idx, stage)
                    Next
                    For idx As Integer = 0 To prevStrainEnd.Length - 1
                        prevStrainEnd(idx) = strainHistEnd(idx, stage)
                    Next
                End If

                ' instant settlement of each sublayer
                For tIdx = 0 To nTimes - 1
                    subIdx = 0
                    For ix = 0 To nLayers - 1
                        sumInst = 0
                        ' Sublayers are 0.5 thick, the last takes the remainder, and any beyond
                        ' the layer get 0. Thickness 1.3 with 3 sublayers gives 0.5, 0.5, 0.3.
                        ' With fewer sublayers, part of the layer is left out.
                        For sj As Integer = 0 To nSub(ix) - 1
                            If thick(ix) - (sj + 1) * 0.5 > 0 Then
                                subThick(subIdx) = 0.5
                            ElseIf 0.5 * sj > thick(ix) Then
                                subThick(subIdx) = 0
                            Else
                                subThick(subIdx) = thick(ix) - 0.5 * sj
                            End If
                            subOcr(subIdx) = ocr(ix)
                            subUnitWt(subIdx) = unitWt(ix)
                            subUnitWtWater(subIdx) = unitWtWater
                            subKappa(subIdx) = kappa(ix)
                            subLambda(subIdx) = lambda(ix)
                            subCreepIdx(subIdx) = creepIdx(ix)
                            subSpecVol(subIdx) = specVol(ix)
                            subRefTime(subIdx) = refTime(ix)
                            ' sigV0 is the effective stress at mid-sublayer and must stay
                            ' positive, since it enters Log10 and ratios below. The added 0.1
                            ' keeps the first value above 0 even for zero buoyant weight.
                            If subIdx = 0 Then
                                sigV0(tIdx, subIdx) = (subUnitWt(subIdx) - subUnitWtWater(subIdx)) * subThick(subIdx) / 2 + 0.1
                            Else
                                ' The lower half of the sublayer above is counted with the nominal
                                ' 0.5 thickness.
                                sigV0(tIdx, subIdx) = sigV0(tIdx, subIdx - 1) + (subUnitWt(subIdx) - subUnitWtWater(subIdx)) * subThick(subIdx) / 2 + (subUnitWt(subIdx - 1) - subUnitWtWater(subIdx - 1)) * 0.5 / 2 + 0.1
                            End If
                            ' ocrType 0 reads ocr as a ratio (pc = ocr·σv0); any other value reads
                            ' it as an added stress (pc = σv0 + ocr). sigEq = pc^(1 −
                            ' κ/λ)·σv0^(κ/λ). With ocr = 2, σv0 = 10 and κ/λ = 0.1 this is
                            ' 20^0.9·10^0.1 ≈ 18.66.
                            If ocrType(ix) = 0 Then
                                sigEq(tIdx, subIdx) = Math.Pow(subOcr(subIdx) * sigV0(tIdx, subIdx), 1 - subKappa(subIdx) / subLambda(subIdx)) * Math.Pow(sigV0(tIdx, subIdx), subKappa(subIdx) / subLambda(subIdx))
                            Else
                                sigEq(tIdx, subIdx) = Math.Pow(subOcr(subIdx) + sigV0(tIdx, subIdx), 1 - subKappa(subIdx) / subLambda(subIdx)) * Math.Pow(sigV0(tIdx, subIdx), subKappa(subIdx) / subLambda(subIdx))
                            End If
                            If stage = 0 Then
                                sigStart(tIdx, subIdx) = sigV0(tIdx, subIdx)
                            Else
                                sigStart(tIdx, subIdx) = sigV0(tIdx, subIdx) + priorLoad(stage - 1)
                            End If
                            ' On stage 0 with no prior strain this returns pc itself, because
                            ' λ·log σeq − κ·log σv0 = (λ − κ)·log pc. Each unit of v·strain raises
                            ' log10 pc by 1/(λ − κ). λ must differ from κ.
                            sigPc(tIdx, subIdx) = Math.Pow(10, (subSpecVol(subIdx) * prevStrain(subIdx) - (subKappa(subIdx) * Math.Log10(sigStart(tIdx, subIdx)) - subLambda(subIdx) * Math.Log10(sigEq(tIdx, subIdx)))) / (subLambda(subIdx) - subKappa(subIdx)))
                            sigFinal(tIdx, subIdx) = sigStart(tIdx, subIdx) + loadAt(tIdx)
                            sigPcEnd(tIdx, subIdx) = Math.Pow(10, (subSpecVol(subIdx) * prevStrainEnd(subIdx) - (subKappa(subIdx) * Math.Log10(sigStart(tIdx, subIdx)) - subLambda(subIdx) * Math.Log10(sigEq(tIdx, subIdx)))) / (subLambda(subIdx) - subKappa(subIdx)))
                            ' creepAge is the strain gap between the end-of-stage preconsolidation
                            ' stress and the final stress. It is 0 once the load passes sigPcEnd.
                            If sigFinal(tIdx, subIdx) > sigPcEnd(tIdx, subIdx) Then
                                creepAge(tIdx, subIdx) = 0
                            Else
                                creepAge(tIdx, subIdx) = (subLambda(subIdx) - subKappa(subIdx)) / subSpecVol(subIdx) * Math.Log10(sigPcEnd(tIdx, subIdx) / sigFinal(tIdx, subIdx))
                            End If
                            ' Recompression along κ up to pc, then virgin loading along λ. With κ
                            ' = 0.02, λ = 0.2, v = 2, and stress going from 10 to 40 with pc = 20:
                            ' 0.01·log 2 + 0.1·log 2 ≈ 0.0331.
                            If sigFinal(tIdx, subIdx) > sigPc(tIdx, subIdx) Then
                                strainInst(tIdx, subIdx) = subKappa(subIdx) / subSpecVol(subIdx) * Math.Log10(sigPc(tIdx, subIdx) / sigStart(tIdx, subIdx)) + subLambda(subIdx) / subSpecVol(subIdx) * Math.Log10(sigFinal(tIdx, subIdx) / sigPc(tIdx, subIdx))
                            Else
                                strainInst(tIdx, subIdx) = subKappa(subIdx) / subSpecVol(subIdx) * Math.Log10(sigFinal(tIdx, subIdx) / sigStart(tIdx, subIdx))
                            End If
                            subSettle(tIdx, subIdx) = strainInst(tIdx, subIdx) * subThick(subIdx)
                            sumInst += strainInst(tIdx, subIdx) * subThick(subIdx)
                            subIdx += 1
                            ' instSettle is rewritten after every sublayer, so it holds the layer
                            ' sum once the inner loop ends.
                            instSettle(tIdx, ix) = sumInst
                            ' loadAt must be non-zero here. times(0) = 0.001, so a ramped load is
                            ' already positive at the first time whenever loadInc is.
                            mvT(tIdx, ix) = instSettle(tIdx, ix) / loadAt(tIdx) / thick(ix)
                            ' Only the last output time sets the mv, kv and kh used for the
                            ' consolidation coefficients below.
                            If tIdx = nTimes - 1 Then
                                mvByStage(ix, stage) = mvT(nTimes - 1, ix)
                                kvLayer(ix) = kVert(ix)
                                khLayer(ix) = kHoriz(ix)
                                layerMv(ix) = mvByStage(ix, stage)
                            End If
                        Next
                    Next
                Next

                ' creep settlement during loading
                For tIdx = 0 To nTimes - 1
                    subIdx = 0
                    For ix = 0 To nLayers - 1
                        For jx = 0 To nSub(ix) - 1
                            If subThick(subIdx) <> 0 Then
                                If subCreepIdx(subIdx) <> 0 Then
                                    ' NaN in creepTa and creepTb marks a sublayer with no creep at
                                    ' that time: zero thickness, zero creep index, or t/2 still
                                    ' below subRefTime.
                                    If times(tIdx) / 2 >= subRefTime(subIdx) Then
                                        If sigFinal(tIdx, subIdx) < sigPc(tIdx, subIdx) Then
                                            ' The age equivalent to the strain gap:
                                            ' tref·10^(v·creepAge/Cα) − tref, which is zero at
                                            ' creepAge = 0.
                                            creepTa(tIdx, subIdx) = subRefTime(subIdx) * Math.Pow(10, subSpecVol(subIdx) * creepAge(tIdx, subIdx) / subCreepIdx(subIdx)) - subRefTime(subIdx)
                                        Else
                                            creepTa(tIdx, subIdx) = 0
                                        End If
                                        ' Age counts from mid-ramp: t/2 during the ramp, t −
                                        ' rampTime/2 after it. The two agree at t = rampTime.
                                        If times(tIdx) < rampTime(stage) Then
                                            creepTb(tIdx, subIdx) = creepTa(tIdx, subIdx) + times(tIdx) / 2 - subRefTime(subIdx)
                                        Else
                                            creepTb(tIdx, subIdx) = creepTa(tIdx, subIdx) + times(tIdx) - rampTime(stage) / 2 - subRefTime(subIdx)
                                        End If
                                    Else
                                        creepTa(tIdx, subIdx) = Double.NaN
                                        creepTb(tIdx, subIdx) = Double.NaN
                                    End If
                                Else
                                    creepTa(tIdx, subIdx) = Double.NaN
                                    creepTb(tIdx, subIdx) = Double.NaN
                                End If
                            Else
                                creepTa(tIdx, subIdx) = Double.NaN
                                creepTb(tIdx, subIdx) = Double.NaN
                            End If
                            If (subRefTime(subIdx) + creepTb(tIdx, subIdx)) / subRefTime(subIdx) <= 0 Then
                                creepSa(tIdx, subIdx) = 0
                            Else
                                creepSa(tIdx, subIdx) = subCreepIdx(subIdx) / subSpecVol(subIdx) * Math.Log10((subRefTime(subIdx) + creepTb(tIdx, subIdx)) / subRefTime(subIdx))
                            End If
                            If Double.IsNaN(creepSa(tIdx, subIdx)) Then creepSa(tIdx, subIdx) = 0
                            ' This creep counts only on the current load stage's own pass;
                            ' replayed earlier stages get 0.
                            If stage = loadStage Then
                                If subThick(subIdx) * creepSa(tIdx, subIdx) <> 0 Then
                                    If creepAge(tIdx, subIdx) <= 1000000.0 Then
                                        If times(tIdx) / 2 < subRefTime(subIdx) Then
                                            creepSetA(tIdx, subIdx) = 0
                                        Else
                                            creepSetA(tIdx, subIdx) = (creepSa(tIdx, subIdx) / (1 + creepSa(tIdx, subIdx) / 1000000.0) - creepAge(tIdx, subIdx)) * subThick(subIdx)
                                        End If
                                    Else
                                        creepSetA(tIdx, subIdx) = 0
                                    End If
                                Else
                                    creepSetA(tIdx, subIdx) = 0
                                End If
                            Else
                                creepSetA(tIdx, subIdx) = 0
                            End If
                            subIdx += 1
                        Next
                    Next
                Next

                ' vertical drain coefficients
                For ix = 0 To nLayers - 1
                    If thick(ix) <> 0 Then
                        If patternFlag(ix) = 0 Then
                            ' 0.525·S and 0.564·S are the radii of circles with the area of one
                            ' drain's cell in a triangular and a square grid. S = 2 gives 1.05 and
                            ' 1.128.
                            infRadius(ix) = 0.525 * drainSpacing(ix)
                        Else
                            infRadius(ix) = 0.564 * drainSpacing(ix)
                        End If
                        smearRadius(ix) = smearRatio(ix) * drainRadius(ix)
                        nRatio(ix) = infRadius(ix) / drainRadius(ix)
                        ' smearType 0 to 4 select MuI, MuC, MuL, muP and muLX. Any other value
                        ' leaves muDrain(ix) as it was.
                        If smearType(ix) = 0 Then
                            muDrain(ix) = MuI(nRatio(ix), smearRatio(ix), permRatio(ix))
                        ElseIf smearType(ix) = 1 Then
                            muDrain(ix) = MuC(nRatio(ix), smearRatio(ix), permRatio(ix))
                        ElseIf smearType(ix) = 2 Then
                            muDrain(ix) = MuL(nRatio(ix), smearRatio(ix), permRatio(ix))
                        ElseIf smearType(ix) = 3 Then
                            muDrain(ix) = muP(nRatio(ix), smearRatio(ix), permRatio(ix))
                        ElseIf smearType(ix) = 4 Then
                            muDrain(ix) = muLX(nRatio(ix), smearRatio(ix), permRatio(ix))
                        End If
                        khkv(ix) = khLayer(ix) / kvLayer(ix)
                        If drainFlag(ix) = 1 Then
                            ' Only layers with drainFlag 1 get drain flow, with coefficient
                            ' kh/re²/μ.
                            chCoef(ix) = kHoriz(ix) / Math.Pow(infRadius(ix), 2) / muDrain(ix)
                        Else
                            chCoef(ix) = 0
                        End If
                        ' Ratios are taken against layer 0. Layer 0 therefore needs non-zero kVert
                        ' and layerMv, and drains for chRatio.
                        kvRatio(ix) = kVert(ix) / kVert(0)
                        chRatio(ix) = chCoef(ix) / chCoef(0)
                        mvRatio(ix) = layerMv(ix) / layerMv(0)
                    End If
                Next
                ' Time is scaled by the full depth: kv0/(H²·mv0·γw), with H the total thickness.
                cvCoef = kVert(0) / Math.Pow(totalThick, 2) / layerMv(0) / unitWtWater
                If drainFlag(0) = 1 Then
                    chScaled = 2 * chCoef(0) / layerMv(0) / unitWtWater
                Else
                    chScaled = 0
                End If

                ' depth of each layer top
                For ix = 0 To nLayers - 1
                    If ix = 0 Then
                        layerTop(ix) = 0
                    Else
                        layerTop(ix) = layerTop(ix - 1) + thick(ix - 1)
                    End If
                Next
                ' Rows follow the 39 times. Columns hold the nLayers layer averages, then the nOut
                ' depths.
                ReDim speccOut(times.GetLength(0), nLayers + outDepth.GetLength(0))

                ' excess pore pressures
                If nSegs = 0 Then
                    speccRaw = SPECCON(cvCoef, chScaled, drainType, rampTime(stage), numEigs, thick, kvRatio, chRatio, mvRatio, times, outDepth)
                    For row As Integer = 0 To speccRaw.GetLength(0) - 1
                        For col As Integer = 0 To speccRaw.GetLength(1) - 1
                            ' SPECCON takes no load value, so its output is scaled here by the
                            ' stage increment.
                            speccRaw(row, col) *= loadInc(stage)
                        Next
                    Next
                    For row As Integer = 0 To times.GetLength(0) - 1
                        For layer As Integer = 0 To nLayers - 1
                            ' SPECCON's arrays start at 1, hence the +1. Column nLayers + 1 of
                            ' speccRaw is its whole-depth average, which the +2 below skips. At
                            ' most 40 output depths fit.
                            speccOut(row, layer) = speccRaw(row + 1, layer + 1)
                        Next
                        For col As Integer = nLayers To speccOut.GetLength(1) - 1
                            speccOut(row, col) = speccRaw(row + 1, col + 2)
                        Next
                    Next
                Else
                    appendFlag = 1
                    segOffset = 0
                    For seg As Integer = 0 To nSegs
                        Dim firstLayer As Integer
                        ' The last segment uses drainType; every inner segment is given 2.
                        If seg = nSegs Then
                            If drainType = 2 Then
                                segDrn(seg) = 2
                            Else
                                segDrn(seg) = 1
                            End If
                        Else
                            segDrn(seg) = 2
                        End If
                        firstLayer = CInt(segBounds(2 * seg))
                        lastLayer = CInt(segBounds(2 * seg + 1))
                        segThk = thick.Skip(firstLayer).Take(lastLayer - firstLayer + 1).ToArray()
                        segKv = kvRatio.Skip(firstLayer).Take(lastLayer - firstLayer + 1).ToArray()
                        segCh = chRatio.Skip(firstLayer).Take(lastLayer - firstLayer + 1).ToArray()
                        segMv = mvRatio.Skip(firstLayer).Take(lastLayer - firstLayer + 1).ToArray()
                        firstOut = 0
                        For outIdx As Integer = 0 To outDepth.GetLength(0) - 1
                            If outDepth(outIdx) >= layerTop(firstLayer) Then
                                firstOut = outIdx
                                Exit For
                            End If
                            firstOut = 1
                        Next
                        If seg <> nSegs Then
                            For outIdx As Integer = 0 To outDepth.GetLength(0) - 1
                                If outDepth(outIdx) >= layerTop(lastLayer) Then
                                    lastOut = If(outDepth(outIdx) = layerTop(lastLayer), outIdx, outIdx - 1)
                                    Exit For
                                End If
                                lastOut = outIdx
                            Next
                        Else
                            lastOut = outDepth.GetLength(0) - 1
                        End If
                        If seg = 0 Then
                            segDepth = outDepth.Skip(firstOut).Take(lastOut - firstOut + 1).ToArray()
                        ElseIf firstOut = 0 Then
                            ReDim segDepth(lastOut - firstOut)
                            appendFlag = 0
                        Else
                            segDepth = outDepth.Skip(firstOut).Take(lastOut - firstOut + 1).Select(Function(depth) depth - layerTop(firstLayer)).ToArray()
                        End If
                        segCount = segThk.Length
                        speccRaw = SPECCON(cvCoef, chScaled, segDrn(seg), rampTime(stage), numEigs, segThk, segKv, segCh, segMv, times, segDepth)
                        For row As Integer = 0 To times.GetLength(0) - 1
                            For layer As Integer = firstLayer To lastLayer
                                speccOut(row, layer) = loadInc(stage) * speccRaw(row + 1, layer - firstLayer + 1)
                            Next
                        Next
                        If appendFlag = 1 Then
                            For row As Integer = 0 To times.GetLength(0) - 1
                                For depthIdx As Integer = 0 To segDepth.Length - 1
                                    speccOut(row, nLayers + segOffset + depthIdx) = loadInc(stage) * speccRaw(row + 1, segCount + 2 + depthIdx)
                                Next
                            Next
                            segOffset = segOffset + segDepth.Length
                        End If
                    Next
                End If

                For tIdx = 0 To nTimes - 1
                    For ix = 0 To nLayers - 1
                        porePress(tIdx, ix) = speccOut(tIdx, ix)
                    Next
                    ' Row loadStage·nTimes + tIdx places this stage's window, and the column is the
                    ' contributing stage. At least two output depths are needed.
                    poreD1(loadStage * nTimes + tIdx, stage) = speccOut(tIdx, nLayers)
                    poreD2(loadStage * nTimes + tIdx, stage) = speccOut(tIdx, nLayers + 1)
                Next

                ' pore pressures left by earlier stages
                For tIdx = 0 To nTimes - 1
                    For lyr = 0 To nLayers - 1
                        ' porePrev still holds the previous pass's values here. It must be added
                        ' to poreAccum before being overwritten below.
                        If stage = 0 Then
                            poreAccum(tIdx, lyr) = 0
                        ElseIf loadInc(stage - 1) > 0 Then
                            poreAccum(tIdx, lyr) = poreAccum(tIdx, lyr) + porePrev(tIdx, lyr)
                        Else
                            ' After a zero or negative increment the larger of the two candidates
                            ' is kept.
                            poreAccum(tIdx, lyr) = Max(poreAccum(tIdx, lyr) + porePrev(tIdx, lyr), poreAccum(tIdx, lyr) + loadInc(stage - 1))
                        End If
                        porePrev(tIdx, lyr) = porePress(tIdx, lyr)
                    Next
                Next

                ' degree of consolidation
                For tIdx = 0 To nTimes - 1
                    For lyr = 0 To nLayers - 1
                        If stage = 0 Then
                            ' Degree of consolidation over the total load to date, clamped to
                            ' 0..1. consolDegNew uses only this stage's pore pressure and load.
                            consolDeg(tIdx, lyr) = Max(Min(1 - (poreAccum(tIdx, lyr) + porePress(tIdx, lyr)) / loadAt(tIdx), 1), 0)
                        Else
                            consolDeg(tIdx, lyr) = Max(Min(1 - (poreAccum(tIdx, lyr) + porePress(tIdx, lyr)) / (loadAt(tIdx) + priorLoad(stage - 1)), 1), 0)
                        End If
                        consolDegNew(tIdx, lyr) = Max(Min(1 - porePress(tIdx, lyr) / loadAt(tIdx), 1), 0)
                    Next
                    For jx = 0 To nLayers - 1
                        consolDegZero(tIdx, jx) = Max(Min(1 - poreZero(tIdx, jx) / loadAt(tIdx), 1), 0)
                    Next
                Next

                ' end of primary consolidation
                For jx = 0 To nLayers - 1
                    found = False
                    For tIdx = 0 To nTimes - 1
                        ' The time taken is the output time just before the degree first exceeds
                        ' 0.98. It is 0 if already past at the first time, and the last time if
                        ' never reached.
                        If consolDeg(tIdx, jx) > 0.98 Then
                            If tIdx = 0 Then
                                eopTime98(jx) = 0
                            Else
                                eopTime98(jx) = times(tIdx - 1)
                            End If
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then eopTime98(jx) = times(nTimes - 1)
                Next

                For tIdx = 0 To nTimes - 1
                    subIdx = 0
                    For ix = 0 To nLayers - 1
                        For jx = 0 To nSub(ix) - 1
                            ' eopTime(ix) keeps its earlier value when no sublayer of the layer
                            ' has creepAge at or below 1e6 at any time.
                            If creepAge(tIdx, subIdx) <= 1000000.0 Then eopTime(ix) = eopTime98(ix) - rampTime(stage) / 2
                            subIdx += 1
                        Next
                    Next
                Next

                ' creep settlement after primary consolidation
                For tIdx = 0 To nTimes - 1
                    subIdx = 0
                    For jx = 0 To nLayers - 1
                        For ix = 0 To nSub(jx) - 1
                            If times(tIdx) >= eopTime(jx) Then
                                If Double.IsNaN(creepTa(tIdx, subIdx)) Then
                                    creepExcess(tIdx, subIdx) = Double.NaN
                                Else
                                    ' creepTa is scaled by eopTime/subRefTime and added to the
                                    ' time since eopTime, counted from mid-ramp.
                                    creepExcess(tIdx, subIdx) = creepTa(tIdx, subIdx) * eopTime(jx) / subRefTime(subIdx) + times(tIdx) - rampTime(stage) / 2 - eopTime(jx)
                                End If
                            Else
                                creepExcess(tIdx, subIdx) = 0
                            End If
                            If 1 + creepExcess(tIdx, subIdx) / eopTime(jx) <= 0 Then
                                creepSb(tIdx, subIdx) = 0
                            Else
                                creepSb(tIdx, subIdx) = subCreepIdx(subIdx) / subSpecVol(subIdx) * Math.Log10(1 + creepExcess(tIdx, subIdx) / eopTime(jx))
                            End If
                            ' NaN from sublayers without creep becomes 0 here.
                            If Double.IsNaN(creepSb(tIdx, subIdx)) Then creepSb(tIdx, subIdx) = 0
                            If stage = loadStage Then
                                If creepSb(tIdx, subIdx) * subThick(subIdx) <> 0 Then
                                    If creepAge(tIdx, subIdx) <= 1000000.0 Then
                                        If times(tIdx) >= rampTime(stage) Then
                                            If consolDeg(tIdx, jx) >= 0.98 Then
                                                If eopTime(jx) <= creepTb(tIdx, subIdx) Then
                                                    If times(tIdx) >= rampTime(stage) / 2 + subRefTime(subIdx) Then
                                                        creepEop(tIdx, subIdx) = creepSb(tIdx, subIdx) / (1 + creepSb(tIdx, subIdx) / 1000000.0) * subThick(subIdx) - subThick(subIdx) * creepAge(tIdx, subIdx)
                                                    Else
                                                        creepEop(tIdx, subIdx) = Double.NaN
                                                        creepSetB(tIdx, subIdx) = 0
                                                    End If
                                                Else
                                                    creepEop(tIdx, subIdx) = 0
                                                End If
                                            Else
                                                creepEop(tIdx, subIdx) = 0
                                            End If
                                        Else
                                            creepEop(tIdx, subIdx) = 0
                                        End If
                                    Else
                                        creepEop(tIdx, subIdx) = 0
                                    End If
                                Else
                                    creepEop(tIdx, subIdx) = 0
                                End If
                            Else
                                creepEop(tIdx, subIdx) = 0
                            End If
                            creepSetB(tIdx, subIdx) = Max(0, creepEop(tIdx, subIdx))
                            subIdx += 1
                        Next
                    Next
                Next

                ' weighted creep settlement of each layer
                For tIdx = 0 To nTimes - 1
                    subIdx = 0
                    For ix = 0 To nLayers - 1
                        sumCreep = 0
                        For jx = 0 To nSub(ix) - 1
                            ' The two creep estimates are blended with weight w·U^n. w = 1, n = 2
                            ' and U = 0.5 give 0.25·creepSetA + 0.75·creepSetB.
                            creepSettle(tIdx, subIdx) = creepWeight * Math.Pow(consolDeg(tIdx, ix), creepExp) * creepSetA(tIdx, subIdx) + (1 - creepWeight * Math.Pow(consolDeg(tIdx, ix), creepExp)) * creepSetB(tIdx, subIdx)
                            sumCreep += creepSettle(tIdx, subIdx)
                            subIdx += 1
                        Next
                        creepLayer(tIdx, ix) = sumCreep
                    Next
                Next

                ' total and partial settlements
                For tIdx = 0 To nTimes - 1
                    sumSettle = 0
                    sum1 = 0
                    sum2 = 0
                    sum3 = 0
                    For jx = 0 To nLayers - 1
                        If stage = loadStage Then
                            stageCreep(tIdx, jx) = creepLayer(tIdx, jx)
                            stageInst(tIdx, jx) = instSettle(tIdx, jx)
                        Else
                            ' Replayed earlier stages use the creep and instant settlement frozen
                            ' at the end of their own run.
                            stageCreep(tIdx, jx) = lastCreep(stage, jx)
                            stageInst(tIdx, jx) = lastInst(stage, jx)
                        End If
                        ' Instant settlement grows with this stage's degree of consolidation, and
                        ' creep is added in full.
                        layerSettle(tIdx, jx) = consolDegNew(tIdx, jx) * stageInst(tIdx, jx) + stageCreep(tIdx, jx)
                        sumSettle += layerSettle(tIdx, jx)
                        ' depthLimit values are compared with the layer index. Limits {0, 2, 3}
                        ' sum all layers, layers from 2, and layers from 3. At least three limits
                        ' must be read.
                        If jx >= depthLimit(0) Then sum1 += layerSettle(tIdx, jx)
                        If jx >= depthLimit(1) Then sum2 += layerSettle(tIdx, jx)
                        If jx >= depthLimit(2) Then sum3 += layerSettle(tIdx, jx)
                    Next
                    totSettle(loadStage * nTimes + tIdx, stage) = sumSettle
                    partSettle1(loadStage * nTimes + tIdx, stage) = sum1
                    partSettle2(loadStage * nTimes + tIdx, stage) = sum2
                    partSettle3(loadStage * nTimes + tIdx, stage) = sum3
                Next
                ' Stored only on a stage's own pass, which is the last of its inner loop. It is
                ' read when later load stages replay that stage.
                If stage = loadStage Then
                    For jx = 0 To nLayers - 1
                        lastCreep(stage, jx) = stageCreep(nTimes - 1, jx)
                        lastInst(stage, jx) = stageInst(nTimes - 1, jx)
                    Next
                End If

                ' strains carried to the next stage
                For tIdx = 0 To nTimes - 1
                    subIdx = 0
                    For jx = 0 To nLayers - 1
                        For ix = 0 To nSub(jx) - 1
                            strainStart(tIdx, subIdx) = prevStrain(subIdx) + strainInst(tIdx, subIdx)
                            strainEnd(tIdx, subIdx) = strainStart(tIdx, subIdx) + creepSettle(tIdx, subIdx) / subThick(subIdx)
                            subIdx += 1
                        Next
                    Next
                Next
                subIdx = 0
                For ix = 0 To nLayers - 1
                    For jx = 0 To nSub(ix) - 1
                        ' Column stage + 1 holds the strain at the end of this stage, which the
                        ' next stage reads as its start.
                        strainHist(subIdx, stage + 1) = strainStart(nTimes - 1, subIdx)
                        strainHistEnd(subIdx, stage + 1) = strainEnd(nTimes - 1, subIdx)
                        subIdx += 1
                    Next
                Next
                ' Only stage 0 writes times, since its window is measured from the start of stage
                ' 0. Values are multiplied by 365.24, the days in a year.
                If stage = 0 Then
                    For ix = 0 To nTimes - 1
                        outTime(nTimes * loadStage + ix) = times(ix) * 365.24
                    Next
                End If
            Next
        Next

        ' sum the contributions of all stages
        For ix = 0 To nTimes * nStages - 1
            ' Each output row sums the contributions of all stages. Stages later than a row's
            ' window leave zeros there.
            For jx = 0 To nStages - 1
                totSum(ix) = totSum(ix) + totSettle(ix, jx)
                partSum1(ix) = partSum1(ix) + partSettle1(ix, jx)
                partSum2(ix) = partSum2(ix) + partSettle2(ix, jx)
                partSum3(ix) = partSum3(ix) + partSettle3(ix, jx)
                poreD1Sum(ix) = poreD1Sum(ix) + poreD1(ix, jx)
                poreD2Sum(ix) = poreD2Sum(ix) + poreD2(ix, jx)
            Next
        Next

        For ix = 0 To nTimes * nStages - 1
            ' {0,5} pads to at least five characters but never truncates.
            settWriter.Write("{0,5}" & Space(3), outTime(ix))
            settWriter.Write("{0,5}" & Space(3), totSum(ix))
            settWriter.Write("{0,5}" & Space(3), partSum1(ix))
            settWriter.Write("{0,5}" & Space(3), partSum2(ix))
            settWriter.Write("{0,5}" & Space(3), partSum3(ix))
            settWriter.WriteLine()
        Next
        For ix = 0 To nTimes * nStages - 1
            eppWriter.Write("{0,5}" & Space(3), outTime(ix))
            eppWriter.Write("{0,5}" & Space(3), poreD1Sum(ix))
            eppWriter.Write("{0,5}" & Space(3), poreD2Sum(ix))
            eppWriter.WriteLine()
        Next
        reader.Close()
        settWriter.Close()
        eppWriter.Close()
    End Sub

    ''' <summary>
    ''' Prints every row and column, including index 0, in scientific notation with 7 decimals.
    ''' </summary>
    Public Sub printfmatrix(outFile As StreamWriter, ByVal A(,) As Double)

        Dim i As Integer, j As Integer

        For i = 0 To UBound(A, 1)

            For j = 0 To UBound(A, 2)
                outFile.Write("{0,14:e7}" & Space(3), A(i, j))
            Next
            outFile.Write(vbCrLf)
        Next

    End Sub

    ''' <summary>
    ''' Writes one value per line.
    ''' </summary>
    Public Sub printfvector(outFile As StreamWriter, ByVal b() As Double)

        Dim j As Integer

        For j = 0 To UBound(b, 1)
            outFile.Write("{0,14:e7}" & Space(3), b(j))
            outFile.Write(vbCrLf)

        Next
    End Sub

    ''' <summary>
    ''' Drain factor with no smear; s and kap are ignored. n = 20 gives 400/399·(ln 20 − 0.75) +
    ''' (1/399)(1 − 1/1600) ≈ 2.2539. n must exceed 1.
    ''' </summary>
    Function MuI(ByVal N As Double, Optional ByVal s As Double = 5, Optional ByVal kap As Double = 5) As Double

        MuI = (Math.Pow(N, 2) / (Math.Pow(N, 2) - 1)) * (Math.Log(N) + (-0.75)) + (1 / (Math.Pow(N, 2) - 1)) * (1 - (1 / (4 * Math.Pow(N, 2))))

    End Function

    ''' <summary>
    ''' With s = 1 the kap terms drop out and the result equals MuI for the same N.
    ''' </summary>
    Function MuC(ByVal N As Double, ByVal s As Double, ByVal kap As Double) As Double

        Dim t1, t2, t3, t4 As Double
        t1 = (Math.Pow(N, 2) / (Math.Pow(N, 2) - 1)) * ((Math.Log(N / s)) + (kap * Math.Log(s)) - 0.75)
        t2 = (Math.Pow(s, 2) / (Math.Pow(N, 2) - 1)) * (1 - (s ^ 2 / (4 * N ^ 2)))
        t3 = kap / (Math.Pow(N, 2) - 1)
        t4 = (((Math.Pow(s, 4) - 1) / (4 * Math.Pow(N, 2))) - Math.Pow(s, 2) + 1)
        MuC = t1 + t2 + (t3 * t4)

    End Function

    Function MuL(ByVal N As Double, ByVal s As Double, ByVal kap As Double) As Double

        ' With s = 1 or kap = 1 the ideal value is used. The general branch would divide by s − 1,
        ' or by c = 0.
        If s = 1 Or kap = 1 Then

            MuL = MuI(N, s, kap)

        Else
            Dim c, h, v00, v01, v0 As Double
            c = (kap - 1) / (s - 1)
            h = (s - kap) / (s - 1)
            Dim mu00, v1, v2, w0, v1x As Double
            Dim w1, w2, w3, w4, w5 As Double

            ' s = kap makes h = 0, which the general branch divides by, so a separate closed form
            ' is used.
            If s <> kap Then

                v00 = Math.Pow(N, 2) / (Math.Pow(N, 2) - 1)
                v01 = Math.Log(N / s) + (Math.Pow(s, 2) / Math.Pow(N, 2) * (1.0 - Math.Pow(s, 2) / (4 * Math.Pow(N, 2)))) - 0.75
                v1 = kap * (1 - Math.Pow(s, 2) / Math.Pow(N, 2))
                v2 = (1 / h * Math.Log(s / kap)) - (1 / (Math.Pow(N, 2) * Math.Pow(c, 2)) * (kap - 1 - (h * Math.Log(kap))))
                mu00 = v01 + (v1 * v2)
                w1 = 1 / (Math.Pow(N, 2) * h)
                w2 = Math.Pow(s, 2) * Math.Log(s) - (Math.Pow(s, 2) - 1) / 2

                w3 = 1 / Math.Pow(c, 2) * (((Math.Pow(kap, 2) - 1) / 2) - (Math.Pow(kap, 2) * Math.Log(kap)) + 2 * h * (kap * Math.Log(kap) - (kap - 1)))

                w4 = -1 / (Math.Pow(N, 4) * Math.Pow(c, 2))

                w5 = (h / 3 * (Math.Pow(s, 2) - 1)) + (2 / 3 * (Math.Pow(s, 2) * kap - 1)) - (Math.Pow(s, 2) - 1) + h / (Math.Pow(c, 2)) * ((Math.Pow(kap, 2) - 1) / 2 - (Math.Pow(kap, 2) * Math.Log(kap)) + 2 * h * (kap * Math.Log(kap) - (kap - 1)))

                v0 = kap * (w1 * (w2 + w3) + w4 * w5)

                MuL = v00 * (mu00 + v0)

            Else

                v00 = Math.Pow(N, 2) / (Math.Pow(N, 2) - 1)
                v01 = Math.Log(N / s) + (Math.Pow(s, 2) / Math.Pow(N, 2) * (1.0 - Math.Pow(s, 2) / (4 * Math.Pow(N, 2)))) - 0.75

                v1x = (-s / Math.Pow(N, 2)) * (1 - (Math.Pow(s, 2) / (Math.Pow(N, 2)))) * (s - 1) + ((1 - (Math.Pow(s, 2) / (Math.Pow(N, 2)))) * (s - 1))
                w0 = (s / Math.Pow(N, 4) * ((Math.Pow(s, 2)) - 1)) - (2 * s / (3 * Math.Pow(N, 4)) * ((Math.Pow(s, 3) - 1))) - ((s / Math.Pow(N, 2)) - (Math.Pow(s, 2) / Math.Pow(N, 2))) * (s - 1)

                MuL = v00 * (v01 + v1x + w0)

            End If

        End If

    End Function

    Function muP(ByVal N As Double, ByVal s As Double, ByVal kap As Double) As Double

        Dim om, mu01, mu00, r1, r2, r3, r4, R5, R6 As Double
        Dim sec2, sec3, sec4, sec5, sec6 As Double

        ' s = 1 or kap = 1 would divide by zero below, so the ideal value is returned.
        If s = 1 Or kap = 1 Then


            muP = MuI(N, s, kap)
            Exit Function

        End If

        ' om is real only for kap > 1; a kap between 0 and 1 makes it NaN.
        om = Math.Sqrt(kap / (kap - 1))

        r1 = (Math.Log(N / s)) - 0.75 + (Math.Pow(s, 2) / Math.Pow(N, 2) * (1 - Math.Pow(s, 2) / (4 * Math.Pow(N, 2))))
        r2 = (1 - Math.Pow(s, 2) / Math.Pow(N, 2)) * Math.Pow(om, 2)
        r3 = 1 / (Math.Pow(om, 2) - Math.Pow((s / (s - 1)), 2))
        r4 = Math.Log(s / Math.Sqrt(kap)) - ((s / (s - 1)) / (2 * om)) * Math.Log((om + 1) / (om - 1))
        R5 = 1 / (Math.Pow(N, 2) * Math.Pow((1 / (s - 1)), 2))
        R6 = Math.Log(Math.Sqrt(kap)) - ((s / (s - 1)) / (2 * om)) * Math.Log((om + 1) / (om - 1))

        mu00 = r1 + r2 * ((r3 * r4) + (R5 * R6))

        sec2 = Math.Pow(om, 2) / Math.Pow(N, 2) * (1 / (Math.Pow(om, 2) - Math.Pow((s / (s - 1)), 2))) * (Math.Pow(s, 2) * Math.Log(s) - (0.5 * (Math.Pow(s, 2) - 1)))

        sec3 = -1 / (Math.Pow(N, 2) * Math.Pow((1 / (s - 1)), 2)) * Math.Pow(om, 2) * (1 / (Math.Pow(om, 2) - Math.Pow((s / (s - 1)), 2)))
        sec4 = (Math.Pow(om, 2) / 2) * Math.Log(kap) + ((s / (s - 1)) * om / 2) * Math.Log((om + 1) / (om - 1)) + 0.5 - (s / (s - 1)) - ((Math.Pow(om, 2) - Math.Pow((s / (s - 1)), 2)) * Math.Log(kap))

        sec5 = (Math.Pow(om, 2)) / (Math.Pow(N, 4) * (Math.Pow(1 / (s - 1), 4)))
        sec6 = -(((Math.Pow(om, 2)) / 2) + (Math.Pow(s / (s - 1), 2))) * Math.Log(kap) + ((3 / 2) * om * (s / (s - 1)) * Math.Log((om + 1) / (om - 1))) + 0.5 - (3 * (s / (s - 1)))

        mu01 = sec2 + (sec3 * sec4) + (sec5 * sec6)

        muP = (Math.Pow(N, 2) / (Math.Pow(N, 2) - 1)) * (mu01 + mu00)

    End Function

    Function muLX(ByVal N As Double, ByVal s As Double, ByVal kap As Double) As Double

        ' MuI ignores its last two arguments, so the 5s have no effect.
        If s = 1 Or kap = 1 Then

            muLX = MuI(N, 5, 5)
        Else
            Dim s2, k2 As Double
            If N >= s Then

                muLX = MuL(N, s, kap)

            ElseIf (2 * N - s) <= 1 Then

                ' When 2N − s is at most 1, the ideal value times kap is used.
                muLX = kap * MuI(N, 1, 1)

            Else

                ' k2 is the linear profile's ratio at s2. N = 8, s = 10 and kap = 5 give s2 = 6,
                ' k2 = 1 + 4·5/9 ≈ 3.22, and a result of MuL(8, 6, 3.22)·5/3.22.
                s2 = (2 * N) - s
                k2 = 1 + ((kap - 1) / (s - 1) * (s2 - 1))
                muLX = MuL(N, s2, k2) * kap / k2

            End If

        End If

    End Function

    ''' <summary>
    ''' Computes excess pore pressure in layered ground with vertical flow and drain flow. It
    ''' returns a 1-based array: layer averages, the whole-depth average, then values at the
    ''' requested depths.
    ''' </summary>
    Function SPECCON(ByVal dTv_ As Double, ByVal dTh_ As Double, ByVal drn_ As Integer, ByVal tc_ As Double, _
    ByVal eigs_ As Integer, ByVal thks_() As Double, ByVal kvs_() As Double, ByVal ets_() As Double, ByVal mvs_() As Double, _
    ByVal tout_() As Double, ByVal zout_() As Double)

        Dim ii, jj, kkk, jmin As Integer
        Dim temp As Object
        Dim total_thick As Double
        Dim expMat(,) As Double
        Dim out_Ts(39) As Double
        Dim norm_depths(41) As Double

        eigs = eigs_
        ' dT takes the larger of the two rates, and dTv and dTh become ratios to it with the
        ' larger equal to 1. For example 0.02 and 0.5 give dT = 0.5, dTv = 0.04, dTh = 1. At least
        ' one of the two must be positive; e() multiplies dT back in.
        dT = Max(dTv_, dTh_)
        dTv = dTv_ / dT '  scale out vertical diffusion term
        dTh = dTh_ / dT '  scale out horizontal diffusion term
        drn = drn_
        tc = tc_

        Dim gamMat(,) As Double
        Dim psiMat(,) As Double
        Dim theVec(,) As Double
        Dim psi_on_betas(,) As Double
        Dim eigvecs_inv(,) As Double
        Dim eigvecs(,) As Double
        Dim rowVec(,) As Double
        Dim out_mat(,) As Double
        Dim alreadydone As Boolean

        ' The 0-based inputs are shifted to start at index 1. The fixed sizes cap one call at 39
        ' times, 20 layers and 41 depths.
        For ii = 1 To UBound(tout_) + 1
            out_Ts(ii) = tout_(ii - 1)
        Next

        For ii = 1 To UBound(kvs_) + 1
            kvs(ii) = kvs_(ii - 1)
        Next

        For ii = 1 To UBound(ets_) + 1
            ets(ii) = ets_(ii - 1)
        Next

        For ii = 1 To UBound(mvs_) + 1
            mvs(ii) = mvs_(ii - 1)
        Next

        ' makeM reads eigs and drn, so it must follow their assignment above.
        makeM()

        'the total thickness is the sum of the layers
        For jj = 0 To UBound(thks_)
            total_thick += thks_(jj)
        Next

        nlay = UBound(thks_) + 1
        'calculate global z locations
        For ii = 1 To nlay
            ' Zs holds the layer boundaries scaled to 0..1. Zs(0) is never written and stays 0.
            ' Entries above nlay may be left from an earlier call but are not read.
            Zs(ii) = Zs(ii - 1) + thks_(ii - 1) / total_thick
        Next

        'normalised output depths
        For ii = 1 To UBound(zout_) + 1
            norm_depths(ii) = zout_(ii - 1) / total_thick
        Next


        nlayzero = 0
        ' Only zero-thickness layers at the bottom are counted. the, psi and gam then sum over the
        ' layers above them.
        For ii = nlay To 1 Step -1 'look for zero flux layers
            If Zs(ii) = Zs(ii - 1) Then
                nlayzero += 1
            Else
                Exit For
            End If

        Next

        ReDim psiMat(eigs, eigs)
        ReDim gamMat(eigs, eigs)
        ReDim expMat(eigs, eigs)
        ReDim theVec(eigs, 1)
        ReDim rowVec(1, eigs)
        ' The shape does not follow the input. There are always 39 time rows and 41 depth columns,
        ' after the nlay layer columns and the whole-depth column nlay + 1. Row 0 stays zero, and
        ' unused depth slots hold depth 0, so they give 0.
        ReDim out_mat(UBound(out_Ts), nlay + 1 + UBound(norm_depths))

        For ii = 1 To eigs
            theVec(ii, 1) = the(ii) 'solution in terms of beta_n in orig. eq. 12'
            For jj = 1 To eigs
                psiMat(ii, jj) = psi(ii, jj)
                gamMat(ii, jj) = gam(ii, jj)
            Next jj
        Next ii

        gamMat = MatMopUp(gamMat, 10 ^ -10) 'remove small values generated by machine accuracy
        psiMat = MatMopUp(psiMat, 10 ^ -10)

        ' Multiplying by the inverse of gam turns the generalised problem psi·v = λ·gam·v into an
        ' ordinary one for the QR routine.
        psi_on_betas = MMult(M_INV(gamMat, False, 10 ^ -10), psiMat)

        temp = MatEigenvalue_QR(psi_on_betas) 'eigenvalues, real and imaginary parts
        ' vals is 1-based; vals(0) stays 0.
        ReDim vals(eigs)

        For ii = 1 To eigs
            vals(ii) = temp(ii, 1)
            ' A NaN marking a root that HQR could not converge also passes the <> 0 test, so
            ' non-convergence aborts too. End stops the whole process before sett.txt or epp.txt
            ' get any line, since both are written only at the end of Main.
            If temp(ii, 2) <> 0 Then
                MsgBox("Complex Eigenvalues. Analysis ABORTED")
                End
            End If

        Next


        ' Selection sort, ascending. Column ii of the eigenvector matrix then belongs to the ii-th
        ' smallest eigenvalue.
        For ii = 1 To eigs - 1
            temp = vals(ii)
            jmin = ii

            ' find the index of the smallest element
            For jj = ii + 1 To eigs
                If (vals(jj) < temp) Then
                    temp = vals(jj)
                    jmin = jj
                End If
            Next jj

            'swap the smallest element to the front of the list
            vals(jmin) = vals(ii)
            vals(ii) = temp
        Next ii

        eigvecs_inv = MatEigenvectorInv(psi_on_betas, vals) 'eigenvectors of the sorted eigenvalues
        eigvecs = MMult(gamMat, eigvecs_inv)
        eigvecs = M_INV(eigvecs, False, 10 ^ -10)
        ' eigvecs ends as an eigs × 1 column of modal weights, (gam·V)^-1·theVec, where V holds
        ' the eigenvectors column-wise in sorted order.
        eigvecs = MMult(eigvecs, theVec)

        For ii = 1 To UBound(out_Ts)
            alreadydone = False
            If ii > 1 Then
                ' A repeated output time copies the previous row instead of being recomputed. Row
                ' 1 is never a copy.
                If out_Ts(ii) = out_Ts(ii - 1) Then
                    alreadydone = True
                Else
                    alreadydone = False
                End If
            End If

            If alreadydone = True Then  'don't recalculate repetitive output 
                For jj = 1 To nlay
                    out_mat(ii, jj) = out_mat(ii - 1, jj)
                    out_mat(ii, nlay + 1) = out_mat(ii - 1, nlay + 1)
                Next

                For jj = 1 To UBound(norm_depths)
                    out_mat(ii, nlay + 1 + jj) = out_mat(ii - 1, nlay + 1 + jj)
                Next

            Else 'recalculate output
                For kkk = 1 To eigs
                    ' Only the diagonal is written; the off-diagonal entries of expMat stay zero
                    ' from the ReDim.
                    expMat(kkk, kkk) = e(out_Ts(ii), kkk)
                Next kkk

                'Output in Z
                temp = MMult(MMult(eigvecs_inv, expMat), eigvecs)

                For jj = 1 To nlay

                    If jj > 1 Then
                        ' A zero-thickness layer repeats the value of the layer above. This avoids
                        ' a 0/0 in the average, where Zs(jj) − Zs(jj − 1) would be zero.
                        If Zs(jj) = Zs(jj - 1) Then
                            alreadydone = True
                        Else
                            alreadydone = False
                        End If
                    End If

                    If alreadydone = True Then
                        out_mat(ii, jj) = out_mat(ii, jj - 1)
                    Else
                        For kkk = 1 To eigs
                            ' CS is minus the integral of sin(m·z) over the layer, so dividing by
                            ' the layer height gives minus the layer average. The point values use
                            ' -sin and `the` uses CS, so all three carry the same sign.
                            rowVec(1, kkk) = CS(m(kkk), Zs(jj - 1), Zs(jj)) / (Zs(jj) - Zs(jj - 1))
                        Next kkk
                        out_mat(ii, jj) = MMult(rowVec, temp)(1, 1)
                    End If
                Next jj

                'average over the whole depth

                For kkk = 1 To eigs
                    rowVec(1, kkk) = CS(m(kkk), Zs(0), Zs(nlay)) / (Zs(nlay) - Zs(0))
                Next

                out_mat(ii, nlay + 1) = MMult(rowVec, temp)(1, 1)


                'output at the requested depths
                alreadydone = False
                For jj = 1 To UBound(norm_depths)

                    ' Equal requested depths copy the previous depth column.
                    If jj > 1 Then
                        If norm_depths(jj) = norm_depths(jj - 1) Then
                            alreadydone = True
                        Else
                            alreadydone = False

                        End If
                    End If

                    If alreadydone = True Then
                        out_mat(ii, nlay + 1 + jj) = out_mat(ii, nlay + jj)
                    Else

                        For kkk = 1 To eigs
                            rowVec(1, kkk) = -Math.Sin(m(kkk) * norm_depths(jj))
                        Next kkk

                        out_mat(ii, nlay + 1 + jj) = MMult(rowVec, temp)(1, 1)
                    End If

                Next jj

            End If

        Next ii

        SPECCON = out_mat
    End Function

    Private Function phi(ByVal z As Double, ByVal jj As Integer) As Double
        phi = Math.Sin(z * m(jj))
    End Function

    Sub ConvertToVect(ByVal A As Object, ByRef b As Object, Optional ByVal zeroStart As Boolean = False)

        ' Copies the items of A into the one-dimensional array b.
        ' With zeroStart, b starts at zero and holds the running sums of the items.

        Dim item

        ' With zeroStart, b(0) = 0 and each item adds to the running total: {2, 3, 4} gives {0, 2,
        ' 5, 9}. Without it, {2, 3, 4} is copied as is. An empty A gives {0} or an empty array. An
        ' item equal to Nothing counts as 0.
        If zeroStart Then
            ReDim b(1)
            For Each item In A
                If item = Nothing Then
                    b(UBound(b)) = b(UBound(b) - 1) + 0
                Else
                    b(UBound(b)) = b(UBound(b) - 1) + item
                End If
                ReDim Preserve b(UBound(b) + 1)
            Next
            ReDim Preserve b(UBound(b) - 1)
        Else
            ReDim b(0)
            For Each item In A
                If item = Nothing Then
                    b(UBound(b)) = 0
                Else
                    b(UBound(b)) = item
                End If
                ReDim Preserve b(UBound(b) + 1)
            Next
            ReDim Preserve b(UBound(b) - 1)
        End If

    End Sub

    Sub makeM()
        'generates the wave numbers m()()

        ReDim m(eigs)
        ReDim mp(eigs, eigs)
        ReDim mm(eigs, eigs)
        Dim i, j As Integer

        For j = 1 To eigs
            If drn = 1 Then
                ' drn = 1 gives m = π/2, 3π/2, …, so sin(m·z) is zero at z = 0 and flat at z = 1.
                ' drn = 2 gives m = π, 2π, …, zero at both ends. Any other drn leaves every m at
                ' 0.
                m(j) = (Math.PI / 2) * (2 * j - 1)
            ElseIf drn = 2 Then
                m(j) = Math.PI * j
            End If

        Next

        For i = 1 To eigs
            For j = 1 To eigs
                ' mp and mm are the sums and differences lam needs; mm(i, i) is always 0.
                mp(i, j) = m(j) + m(i)
                mm(i, j) = m(j) - m(i)
            Next j
        Next i
    End Sub

    Function the(ByVal ii As Integer) As Double
        ' I have leave this zero loaded since one of the eigenvalues must be zero and integration yields zero no matter what the inital conditions are.
        Dim kk As Integer
        ' Twice the mv-weighted integral of the basis over the non-zero layers, carrying CS's
        ' sign.
        the = 0
        For kk = 1 To (nlay - nlayzero)
            the = the + mvs(kk) * CS(m(ii), Zs(kk - 1), Zs(kk))
        Next
        the = the * 2
    End Function

    ''' <summary>
    ''' bet must be non-zero. m is never zero for drn 1 or 2.
    ''' </summary>
    Function CS(ByVal bet As Double, ByVal Z1 As Double, ByVal Z2 As Double) As Double
        CS = (Math.Cos(bet * Z2) - Math.Cos(bet * Z1)) / bet
    End Function

    Function psi(ByVal ii As Integer, ByVal jj As Integer)
        Dim total As Double = 0
        Dim kk As Integer

        For kk = 1 To (nlay - nlayzero)
            ' The vertical term uses the product of the basis slopes, m(ii)·m(jj)·cos·cos,
            ' weighted by kvs. The drain term uses sin·sin weighted by ets.
            total = total + dTv * m(jj) * m(ii) * lam(ii, jj, kk, 1) * kvs(kk) + dTh * lam(ii, jj, kk, -1) * ets(kk)
        Next
        psi = total
    End Function

    Function lam(ByVal ii As Integer, ByVal jj As Integer, ByVal ll As Integer, ByVal pORm As Integer) As Double
        ''
        ''   lam_{ii, jj, ll}^{[p or m]}= \int_{zl-1}^{zl}phi_{ll}(z)phi_{j}(z)dz   (Eq. A.5)
        ''   where
        ''   \phi_{ii}(z)= \sin(n_{i}*z)  (Eq. A.1)
        ''   then if ii=jj  that is lam_{ii, ii, ll}
        ''   lam= (Z_{ll}-Z_{ll-1})+ pORm*SN(mp(i,i),Z_{ll-1},Z_{ll}) see Eq. (A.5)
        ''   ll is the LAYER number
        ''   if ii<>jj      that is lam={(ii,jj)}
        ''   lam=SN(mm(ii,jj),Z_{ll-1},Z_{ll})+pORm*SN(mp(i,j),Z_{ll-1},Z_{ll}) see Eq. (A.5)
        ''   note pORm=+1, for Eq. 12, 13 in iasar paper and Eq. 18, 19)
        ''   while pORm=-1, for Eq. A.3, A.4 and A.5, it is used in gam and gam starts from layer 2
        If ii = jj Then
            ' When ii = jj, mm is zero and SN would divide by zero, so that term is integrated
            ' directly as the layer height. pORm = -1 gives twice the integral of sin·sin, and +1
            ' twice the integral of cos·cos.
            lam = (Zs(ll) - Zs(ll - 1)) + pORm * SN(mp(ii, jj), Zs(ll - 1), Zs(ll))
        Else
            lam = SN(mm(ii, jj), Zs(ll - 1), Zs(ll)) + pORm * SN(mp(ii, jj), Zs(ll - 1), Zs(ll))
        End If

    End Function

    ''' <summary>
    ''' The integral of cos(bet·z) from Z1 to Z2. bet = 0 gives 0/0, which lam avoids.
    ''' </summary>
    Function SN(ByVal bet As Double, ByVal Z1 As Double, ByVal Z2 As Double) As Double
        SN = (Math.Sin(bet * Z2) - Math.Sin(bet * Z1)) / bet
    End Function

    Function gam(ByVal ii As Integer, ByVal jj As Integer)
        Dim total As Double = 0
        Dim kk As Integer

        For kk = 1 To (nlay - nlayzero)
            ' The mv-weighted overlap of the basis functions; it is the right-hand matrix of the
            ' generalised problem.
            total = total + mvs(kk) * lam(ii, jj, kk, -1)
        Next
        gam = total
    End Function

    Public Function MatMopUp(ByVal Mat(,) As Double, Optional ByVal ErrMin As Double = 0.0000000001)

        'The mop up function is designed simply to put zero's where these
        'have been calculated as extremely small values due to the inherent
        'inaccuracy of numeric methods.

        Dim Mn1, Mn2 As Integer
        ' Mat refers to the caller's array, so the caller's matrix is zeroed in place too. Row and
        ' column 0 are not checked.

        For Mn1 = 1 To UBound(Mat, 1)
            For Mn2 = 1 To UBound(Mat, 2)
                If IsNumeric(Mat(Mn1, Mn2)) Then

                    If Math.Abs(Mat(Mn1, Mn2)) < ErrMin Then
                        Mat(Mn1, Mn2) = 0
                    End If
                End If
            Next
        Next

        MatMopUp = Mat

    End Function

    Public Function M_PROD(ByVal ParamArray Mat() As Object)

        Dim Mt0
        Dim i As Integer
        Mt0 = Mat(0)
        For i = 1 To UBound(Mat)
            Mt0 = MMult(Mt0, Mat(i))
        Next

        M_PROD = Mt0

    End Function

    Function MMult(ByVal xArray(,) As Double, ByVal YArray(,) As Double)
        ''
        ''   Args    : xArray, YArray
        ''   Returns : xArray*YArray
        ''   Pre     : The number of columns of xArray MUST equal the number of rows of YArray.
        ''   Post    : Returns the product matrix or a message box if the matrix product is not defined.
        ''   CTL     :
        ''   REF     :
        ''   DATE    : 05-Jan-1994, 21-Oct-1999, 30-Jan-2006, 09-March-2011
        ''
        Dim i, j, k As Integer
        Dim nxrow, nxcol, nyrow, nycol As Integer
        nxrow = UBound(xArray, 1)
        nxcol = UBound(xArray, 2)
        nyrow = UBound(YArray, 1)
        nycol = UBound(YArray, 2)
        '
        '  In the product matrix A=(a(ij))=(xArray(ij))*(YArray(ij))
        '  there are nxrow*nycol elements in A.
        If nxcol <> nyrow Then
            ' On a size mismatch a message box is shown and Nothing is returned.
            MsgBox("维数不对，请检查后操作！", , "矩阵相乘错误")
        Else
            ' The loops include index 0. In the 1-based matrices used here row and column 0 stay
            ' zero, so they add nothing to the 1-based product.
            Dim mult(nxrow, nycol) As Double

            For j = 0 To nxrow
                For i = 0 To nycol
                    For k = 0 To nxcol
                        mult(j, i) = mult(j, i) + xArray(j, k) * YArray(k, i)
                    Next
                Next
            Next
            '
            '  Move the result to the return array.
            MMult = mult
        End If

    End Function

    ''' <summary>
    ''' IMode False reduces with GJ1 using full pivoting; True uses GJI.
    ''' </summary>
    Public Function M_INV(ByVal Mat(,) As Double, Optional ByVal IMode As Boolean = False, Optional ByVal tiny As Double = 0.0000000000000002)
        ''
        ''   Args    :
        ''   Returns : The inverse of a square matrix.
        ''   Pre     : xArray must be a square matrix of the form a(i,j)
        ''   Post    : Returns the inverse matrix, or "?" or the error text of GJ1 or GJI if the inverse does not exist.
        ''   CTL     : GJ1, GJI
        ''   REF     :
        ''   DATE    : 03-Jan-1994, 11-Nov-2011
        ''
        Dim Mn, Mn2 As Integer
        Dim Mnew(,) As Double
        Dim retVal As Object
        '
        ReDim Mnew(UBound(Mat, 1), UBound(Mat, 1))
        ' Only indices 1..N are copied, so row and column 0 of the copy stay zero.
        For Mn = 1 To UBound(Mat, 1)
            For Mn2 = 1 To UBound(Mat, 1)
                Mnew(Mn, Mn2) = Mat(Mn, Mn2)

            Next
        Next

        If IsArray(Mnew) Then

            If (UBound(Mnew, 1) <> UBound(Mnew, 2)) Then
                retVal = "?"
                M_INV = retVal
                Exit Function
            Else

                If IMode = False Then
                    GJ1(Mnew, , tiny, retVal)
                Else
                    GJI(Mnew, , , tiny, retVal)

                End If

                If retVal = "" Then

                    M_INV = Mnew
                Else
                    M_INV = retVal
                End If

            End If

        End If

    End Function

    Sub GJ1(ByRef A(,) As Double, Optional ByVal Det As Object = Nothing, Optional ByVal dTiny As Double = 0.0000000000000002, Optional ByRef RetErr As Object = Nothing)
        ''
        ''   Args    : A, Det, dTiny, RetErr
        ''   Returns : Determinant of the matrix A and the reduced form of A.
        ''   Pre     : A is a square matrix A(i,j)
        ''   Post    : The determinant and reduced matrix or RetErr contains relevent information
        ''   CTL     :
        ''   REF     : NR
        ''   DATE    : 23-Nov-1995, 27-Mar-2006, 5-Sep-2011, 17-Aug-2013
        ''
        '   This procedure will always return the identity matrix for singular matrices.
        '   dTiny is the value to determine the singular condition -   Abs(A) <= dTiny.
        '   The procedure will exit with Det returned as 0.0.

        Dim i As Integer, j As Integer
        Dim r, c, p As Integer
        Dim YesDet As Boolean                           '  Determined if a determinant is to be calculated or not.

        If IsNothing(dTiny) Then dTiny = 0.0000000000000002
        If Not IsNothing(Det) Then YesDet = True
        ' N, k and PivotMax are module fields shared with GJ2, GJI, NormalizeVector and IsMatrix
        ' or IsVector. Their values hold only within one call.
        N = UBound(A, 1)                                ' size of square matrix A(i,j) to be reduced

        ' Each pivot step records at most one row swap and one column swap, hence 2N slots.
        Dim SWARR(2 * N, 3) As Double                   '  Dimension to hold each swap pair for both row and column 
        Dim SWAPSTACK As Integer = 0                    '  Set no swaps in stack
        Dim SVALUE As Double                            '  Pivot value.

        Det = 1
        RetErr = ""

        On Error GoTo ERRORS
        For k = 1 To N                          ' For each row in square matrix A
            i = k : j = k                       ' Set pivot to diagonal
            PivotMax = 0.0

            ' Full pivoting: the largest magnitude in the remaining block is moved to (k, k).
            For r = k To N                      '  Search for Max pivot in each successive row
                For c = k To N
                    If Math.Abs(A(r, c)) > PivotMax Then i = r : j = c : PivotMax = Math.Abs(A(r, c))
                Next
            Next

            ' If the largest entry lies on the diagonal and A(k, k) is non-zero, A(k, k) is kept
            ' as the pivot without a swap.
            If i = j And Math.Abs(A(k, k)) <> 0 Then i = k : j = k

            '  Swap couplet for each row and col if required and enter in swap array if swappped. 
            If i > k Then

                SwapRow(A, k, i) ' Swap max pivot to diagonal
                If YesDet Then Det = -Det                       ' Reverse sign of determinant
                SWAPSTACK = SWAPSTACK + 1                     ' Populate / increment swap array
                SWARR(SWAPSTACK, 1) = k : SWARR(SWAPSTACK, 2) = i : SWARR(SWAPSTACK, 3) = 1

            End If

            If j > k Then

                SwapCol(A, k, j)                                ' Swap max pivot to diagonal
                If YesDet Then Det = -Det                       ' Reverse sign of determinant
                SWAPSTACK = SWAPSTACK + 1                     ' Populate / increment swap array
                SWARR(SWAPSTACK, 1) = k : SWARR(SWAPSTACK, 2) = j : SWARR(SWAPSTACK, 3) = 2

            End If

            ' A pivot at or below dTiny ends the sub with A only partly reduced.
            If Math.Abs(A(k, k)) <= dTiny Then A(k, k) = 0 : Det = 0 : RetErr = "singular" : Exit Sub

            SVALUE = A(k, k)                               '  Pivot value
            If YesDet Then Det = Det * SVALUE                       '  Calc Determinant
            A(k, k) = 1                                     '  Set pivot to 1
            For c = 1 To N                                  '  Divide each entry in row A(k,c) by pivot 
                A(k, c) = A(k, c) / SVALUE
            Next

            ' Every other row is reduced, above as well as below, so the inverse remains in A once
            ' the swaps are undone.
            For r = 1 To N                                  '  For each other row in array
                If r <> k And A(r, k) <> 0 Then             '  If A(iRow,kCol) <> 0 And not in same row
                    SVALUE = A(r, k) : A(r, k) = 0
                    For c = 1 To N
                        A(r, c) = A(r, c) - SVALUE * A(k, c)    '  Factorise the row and insert fator at A(iRow,kCol)
                    Next
                End If
            Next

        Next k

        ' Swap the columns or rows back depending upon the swap array pairings - col with col, row with row build in a swap stack.
        For p = SWAPSTACK To 1 Step -1
            ' Undoing the swaps in reverse order, with rows and columns exchanged, turns the
            ' reduced matrix into the inverse of the unpermuted input. A row swap of the input
            ' becomes a column swap of its inverse, and the reverse.
            If SWARR(p, 3) = 1 Then
                SwapCol(A, SWARR(p, 1), SWARR(p, 2))
            Else
                SwapRow(A, SWARR(p, 1), SWARR(p, 2))
            End If
        Next

        Exit Sub

ERRORS:
        RetErr = "overflow"

    End Sub

    ''' <summary>
    ''' b is declared ByVal, but an array argument still refers to the caller's array, so the
    ''' solution is written into the caller's b. Eigen_Inverse_Iteration reads its Z afterwards for
    ''' this reason.
    ''' </summary>
    Sub GJ2(ByRef A(,) As Double, ByVal b(,) As Double, Optional ByVal Det As Object = Nothing, Optional ByVal dTiny As Double = 0.0000000000000002, Optional ByVal RetErr As Object = Nothing)
        ''
        ''   Args    : A, b, Det, dTiny, RetErr
        ''   Returns : The solution to the system (A)(Sol) = b(,m).
        ''   Pre     : A is an Nrow by Ncol solution matrix A(i,j) and b(i,m) is the right hand side
        ''             m is an integer - multiple solutions.
        ''   Post    : Returns the solution to the system if the solution exists or RetErr with an appropriate comment.
        ''   CTL     :
        ''   REF     :
        ''   DATE    : 08-Jan-1994, 11-Aug-2013
        ''
        '   This procedure will always return the identity matrix for singular matrices.
        '   Check if a zero det has returned (is singular)
        '   dTiny is the value to determine the singular condition -   Abs(A(iRow,kCol)) <= dTiny.
        '   The procedure will exit with Det returned as 0.0.
        '
        Dim i As Integer, j As Integer
        Dim I1, J1 As Integer
        Dim YesDet As Boolean                          '  Determined if a determinant is to be calculated or not.
        If Not IsNothing(Det) Then YesDet = True       ' Use by calling procedure
        Dim SizeB As Long = UBound(b, 2)                ' Size of RHS for multiple solution
        N = UBound(A, 1)                                ' size of square matrix A(i,j) to be reduced
        Dim SWARR(2 * N, 3) As Double                   ' Dimension to hold each swap pair for both row and column 
        Dim SWAPSTACK As Integer = 0                    ' Set no swaps in stack
        Dim SVALUE As Double                            ' Pivot value.

        Det = 1
        RetErr = ""

        On Error GoTo ERRORS
        For k = 1 To N                                  ' For each row in square matrix A
            I1 = k : J1 = k                             ' Set pivot to diagonal
            PivotMax = 0.0

            For i = k To N                              ' Search for Max pivot in each successive row
                For j = k To N
                    If Math.Abs(A(i, j)) > PivotMax Then I1 = i : J1 = j : PivotMax = Math.Abs(A(i, j))
                Next
            Next

            If I1 = J1 And Math.Abs(A(k, k)) <> 0 Then I1 = k : J1 = k

            '  Swap couplet for each row and col if required and enter in swap array if swappped. 
            If I1 > k Then

                SwapRow(A, k, I1)                   ' Swap max pivot to diagonal
                ' b moves with A's rows so that the equations stay paired with their right-hand
                ' sides.
                If SizeB > 0 Then SwapRow(b, k, I1)     ' Swap vector entries if b is defined i.e. (size >0)
                If YesDet = True Then Det = -Det        ' Reverse sign of determinant
                SWAPSTACK = SWAPSTACK + 1             ' Populate / increment swap array
                SWARR(SWAPSTACK, 1) = k : SWARR(SWAPSTACK, 2) = I1 : SWARR(SWAPSTACK, 3) = 1

            End If

            If J1 > k Then

                SwapCol(A, k, J1)                       ' Swap max pivot to diagonal
                If YesDet Then Det = -Det                         ' Reverse sign of determinant
                SWAPSTACK = SWAPSTACK + 1               ' Populate / increment swap array
                SWARR(SWAPSTACK, 1) = k : SWARR(SWAPSTACK, 2) = J1 : SWARR(SWAPSTACK, 3) = 2

            End If

            If Math.Abs(A(k, k)) <= dTiny Then A(k, k) = 0 : Det = 0 : RetErr = "singular" : Exit Sub

            SVALUE = A(k, k)                            ' Factorise
            If YesDet Then Det = Det * SVALUE            ' Calc.  Det as factor of pivots
            A(k, k) = 1                                ' Set pivot to 1
            For j = 1 To N
                A(k, j) = A(k, j) / SVALUE             ' Divide each entry in A(i,j) and b(i,j) rows by pivot 
            Next
            For j = 1 To SizeB                            ' Size of RHS
                b(k, j) = b(k, j) / SVALUE
            Next

            For i = 1 To N                              ' For each other row in array
                If i <> k And A(i, k) <> 0 Then
                    SVALUE = A(i, k) : A(i, k) = 0     ' If A(i,k) <> 0 and not in same row then
                    For j = 1 To N
                        A(i, j) = A(i, j) - SVALUE * A(k, j)    ' Factorise the row and insert fator at A(i,k)
                    Next

                    For j = 1 To SizeB
                        b(i, j) = b(i, j) - SVALUE * b(k, j)    ' Factorise the row and insert fator at b(i)
                    Next

                End If

            Next i

        Next k

        ' Swap the columns or rows back depending upon the swap array pairings - col with col, row with row build in a swap stack.
        For i = SWAPSTACK To 1 Step -1
            ' A column swap reorders the unknowns, so undoing it swaps rows of b as well as of A.
            ' A row swap only reorders equations, and b was already swapped with A at that time.
            If SWARR(i, 3) = 1 Then
                SwapCol(A, SWARR(i, 1), SWARR(i, 2))
            Else
                SwapRow(A, SWARR(i, 1), SWARR(i, 2))

                If SizeB > 0 Then SwapRow(b, SWARR(i, 1), SWARR(i, 2))

            End If
        Next

        Exit Sub 'If no errors exit hence do not exec. errors

ERRORS:
        RetErr = "overflow"

    End Sub

    Sub SwapCol(ByRef A(,) As Double, ByVal k As Integer, ByVal j As Integer)
        ''
        ''   Args    : A, k, j
        ''   Returns : No return
        ''   Pre     : Square matrix A is of the form a(j,k) with k,j - 1 to N
        ''   Post    : Swaps columns k and j.
        ''   CTL     :
        ''   REF     :
        ''   DATE    : 08-Jan-1994, 01-Apr-2006
        ''
        Dim R2 As Long, T As Object

        ' Row 0 is skipped, matching the 1-based matrices.
        For R2 = 1 To UBound(A, 1)
            T = A(R2, j)
            A(R2, j) = A(R2, k)
            A(R2, k) = T
        Next

    End Sub

    Public Function MatEigenvalue_QR(ByVal Mat(,) As Double)
        ''
        ''   Args    : Mat
        ''   Returns : Eigen_Val.
        ''   Pre     : N.A.
        ''   Post    : Eigen values.
        ''   CTL     : ELMHES0, HQR, MatrixSort, MatMopUp
        ''   REF     :
        ''   DATE    : 09-JAN-1994, 14-Feb-2006
        Dim a() As Double, WI() As Double
        Dim ETA As Double
        Dim RetVal(,) As Double, MNEW(,) As Double
        Dim row, col As Integer
        Dim nSize As Integer = UBound(Mat, 1)
        ReDim MNEW(nSize, nSize)
        Dim LW As Integer, Ierr As Long

        Ierr = 0  '  Initialises new variable
        ETA = 0.000000000000002  ' accuracy
        For row = 1 To nSize
            For col = 1 To nSize
                MNEW(row, col) = Mat(row, col)
            Next col
        Next

        LW = UBound(MNEW, 1)
        ReDim a(LW)
        ReDim WI(LW)

        ' The matrix is reduced to Hessenberg form first, as HQR expects.
        ELMHES0(LW, MNEW)

        ' low = 1 and igh = LW keep row and column 0 out of the QR steps.
        HQR(nm, LW, 1, LW, MNEW, a, WI, Ierr)

        ReDim RetVal(LW, 2)

        For row = 1 To LW
            ' Only the roots above Ierr have been resolved; rows 1..Ierr are marked NaN.
            If row > Ierr Then
                RetVal(row, 1) = a(row)
                RetVal(row, 2) = WI(row)

            Else
                RetVal(row, 1) = Double.NaN
                RetVal(row, 2) = Double.NaN
            End If

        Next

        RetVal = MatMopUp(RetVal, ETA)
        ' Rows are sorted by the real part, and the imaginary parts move with their row.
        MatrixSort(RetVal, "A") ' sort eigenvalues
        MatEigenvalue_QR = RetVal

    End Function

    Public Sub ELMHES0(ByVal N As Integer, ByRef Mat(,) As Double)
        ''
        ''   Args    : N, Mat.
        ''   Returns : No Return
        ''   Pre     : N.A.
        ''   Post    : Reduces square matrix to Hessenberg form using Gaussian elimanation.
        ''   CTL     :
        ''   REF     : NR
        ''   DATE    : 27-FEB-2006
        ''   Comment: Transcribed from the original Fortran.
        Dim y, I, m As Long, x1 As Double, x2 As Double

        ' For each column, the largest entry below the diagonal is swapped into row m. The
        ' matching column swap keeps the eigenvalues unchanged.
        For m = 2 To (N - 1)                                                    '  "m" is the column
            I = m : x1 = 0                                                  '  Contains largest pivot. Set initially to 0
            For y = m To N
                If Math.Abs(Mat(y, m - 1)) > Math.Abs(x1) Then x1 = Mat(y, m - 1) : I = y '  Search the column for largest pivot
            Next

            If I <> m Then                                                          '  If largest pivot not on the diagonal of row m then swap
                For y = (m - 1) To N
                    SWAP0(Mat(I, y), Mat(m, y))                               '  Swap the rows  (rowI and rowM. from column m to end
                Next
                For y = 1 To N
                    SWAP0(Mat(y, I), Mat(y, m))                               '  Swap the columns (colI and colM)
                Next
            End If

            ' A zero column below the diagonal needs no elimination; a Double tests True when
            ' non-zero.
            If x1 Then
                For I = (m + 1) To N                                            '  Search for the rows to be swapped for each column
                    x2 = Mat(I, m - 1)                                          '  Pivot for each row
                    If x2 Then
                        x2 = x2 / x1                                        '  Divide the Pivots for each row by the Larger Pivot for the Column
                        ' The multiplier is stored where the eliminated entry was, below the
                        ' sub-diagonal.
                        Mat(I, m - 1) = x2                                  '  Enter the coefficients i m the row beneath the ones calculated above
                        For y = m To N
                            Mat(I, y) = Mat(I, y) - x2 * Mat(m, y)          '  Take x2 off each element in row m from column m to the last column
                        Next
                        For y = 1 To N
                            Mat(y, m) = Mat(y, m) + x2 * Mat(y, I)          '  Rotate the coefficients into column m
                        Next
                    End If
                Next

            End If

        Next
    End Sub


    ''' <summary>
    ''' Columns of the result are the eigenvectors in the order of Eigenvalue, whose index 0 is
    ''' unused. Mat itself is copied, not changed.
    ''' </summary>
    Function MatEigenvectorInv(ByVal Mat(,) As Double, ByVal Eigenvalue() As Double)
        ''
        ''   Args    : Mat.
        ''   Returns : Eigen values and Eigen Vector Matrix
        ''   Pre     : N.A.
        ''   Post    : Performs inverse iteration algorithm to calculate the eigen vector
        ''             matrix from the machine  precise eigen values.
        ''   CTL     : Eigen_Inverse_Iteration
        ''   REF     : W. H. Press "Numerical Receipes in C", Ch. 11.3
        ''   DATE    : 3-Feb-2006
        ''   Comment : This routine is attributed (NR, page 371) to J. H. Wilkinson
        ''             "The Algebraic Eigenvalue Problem", Clarendon Press, Oxford 1965
        ''
        Dim EVectInv(,) As Double
        Dim Tolin As Double
        Dim i, j As Integer
        Dim MNEW(,) As Double

        Dim nSize As Integer = UBound(Mat, 1)
        ReDim MNEW(nSize, nSize)
        Tolin = 0.0000000001                       '  Choice of small number that is to be zero.

        For i = 1 To nSize
            For j = 1 To nSize
                MNEW(i, j) = Mat(i, j)
            Next
        Next

        If UBound(MNEW, 1) <> UBound(MNEW, 2) Then
            MatEigenvectorInv = "?"
            Exit Function
        End If
        Eigen_Inverse_Iteration(MNEW, Eigenvalue, EVectInv, Tolin)
        MatEigenvectorInv = EVectInv

    End Function

    Private Function e(ByVal t As Double, ByVal ii As Integer) As Double
        'time factor of each eigenvalue, allowing for a ramp load up to tc

        If tc = 0 Then

            ' With tc = 0 the load is applied at t = 0, and each mode decays as exp(-λ·dT·t).
            e = Math.Exp(-vals(ii) * dT * t)
        Else

            ' For a linear ramp reaching full load at tc, the decay is integrated over the ramp.
            ' With λ·dT = 1 and tc = 2, t = 1 gives (1 − e^-1)/2 ≈ 0.316, and t = 3 gives (e^-1 −
            ' e^-3)/2 ≈ 0.159.
            If t > tc Then
                e = (Math.Exp(-vals(ii) * dT * (t - tc)) - Math.Exp(-vals(ii) * dT * t)) / vals(ii) / dT / tc

            Else
                e = (1 - Math.Exp(-vals(ii) * dT * t)) / vals(ii) / dT / tc


            End If
        End If

    End Function


    Public Sub GJI(ByVal A, Optional ByVal b = Nothing, Optional ByVal Det = Nothing, Optional ByVal dTiny = Nothing, Optional ByRef RetErr = Nothing)
        ''
        '' Args    : A, b, Det, dTiny, RetErr
        '' Returns : The identity matrix of A if A is singular
        ''           The inverse of A and/or the solution matrix to (b)(A)(x) = 0 or b(A)(x) = b
        ''           Det is the determinant of A if Det is requested.
        '' Pre     : A is a square matrix A(Ni,Nj) and b is a solution vector of order Ni
        ''           Both a and b must have the same array rank.
        ''
        '' Post    : Returns inverse of A and/or solution to b or the identity matrix if A is singular.
        ''           RetErr is set if A has overflow or is singular.
        ''
        '' CTL     : SwapRow, MCM_2
        ''
        '' REF     :
        ''
        '' DATE    : 25-Sep-2011

        Dim YesDet As Boolean
        If IsNothing(dTiny) Then dTiny = 0
        If Not IsNothing(Det) Then YesDet = True

        Dim i As Integer, j As Integer, i1 As Integer

        Dim x1 As Double, x2 As Double

        Dim SizeB As Integer
        If IsNothing(b) Then SizeB = 0 Else SizeB = UBound(b, 2)                ' Size of RHS for multiple solution

        N = UBound(A, 1)

        Dim C(N, N) As Double
        Dim D(N) As Double

        RetErr = ""

        On Error GoTo GJIERROR

        For i = 1 To N - 1
            C(i, i) = 1 : D(i) = 1
        Next i


        For k = 1 To N - 1
            i1 = k : PivotMax = 0
            For i = k To N
                If Math.Abs(A(i, k)) > PivotMax Then
                    i1 = i
                    PivotMax = Math.Abs(A(i, k))
                End If
            Next i

            If (i1 > k) Then                                                                                   ' If row entry is largest then swap rows
                SwapRow(A, k, i1)
                SwapRow(C, k, i1)
                If SizeB > 0 Then SwapRow(b, k, i1)
                If YesDet Then D(k) = -D(k)
            End If

            If Math.Abs(A(k, k)) <= dTiny Then
                A(k, k) = 0 : Det = 0 : RetErr = "singular" : Exit Sub
            End If

            For i = 1 To N
                If Math.Abs(A(i, k)) <= tiny Then A(i, k) = 0
                If i <> k And A(i, k) <> 0 Then
                    ' Both rows are scaled so the column-k entries cancel. A(k, k) = 4 and A(i, k)
                    ' = 6 give MCM_ = 12, x2 = 3 and x1 = -2, and -2·6 + 3·4 = 0.
                    MCM_ = MCM_2(Math.Abs(A(k, k)), Math.Abs(A(i, k)))
                    x2 = MCM_ / A(k, k)
                    x1 = -MCM_ / A(i, k)
                    If YesDet Then
                        D(k) = D(k) * x1
                    End If
                    For j = 1 To N
                        A(i, j) = x1 * A(i, j) + x2 * A(k, j)
                        C(i, j) = x1 * C(i, j) + x2 * (C(k, j))
                    Next j
                    For j = 1 To SizeB

                        b(i, j) = x1 * b(i, j) + x2 * b(k, j)
                    Next j
                End If
            Next i
        Next k
        If YesDet Then
            Det = 1
            For i = 1 To N
                Det = Det * (A(i, i) / D(i))
            Next i
        End If


        For i = 1 To N
            For j = 1 To (N)
                C(i, j) = C(i, j) / A(i, i)
            Next j
            For j = 1 To SizeB
                b(i, j) = b(i, j) / A(i, i)
            Next j
        Next i
        A = C
        Exit Sub
GJIERROR:
        RetErr = "overflow"
    End Sub

    Sub SwapRow(ByRef A(,) As Double, ByVal k As Integer, ByVal i As Integer)
        ''
        ''   Args    : A, k, i
        ''   Returns : No return
        ''   Pre     : Square matrix A is of the form a(i,j) with k,j - 1 to N
        ''   Post    : Swaps rows k and i.
        ''   CTL     :
        ''   REF     :
        ''   DATE    : 08-Jan-1994, 01-Apr-2006
        ''
        Dim C2 As Integer, T As Double

        ' Column 0 is skipped, matching the 1-based matrices.
        For C2 = LBound(A, 2) + 1 To UBound(A, 2)
            T = A(i, C2)
            A(i, C2) = A(k, C2)
            A(k, C2) = T
        Next

    End Sub

    Sub HQR(ByVal nm As Object, ByVal N As Integer, ByVal low As Integer, ByVal igh As Integer, ByRef h(,) As Double, ByRef wr() As Double, ByRef wi() As Double, ByRef Ierr As Long)
        ''
        ''   Args    : N,low,igh,H,Wr,Wi,Ierr
        ''   Returns : Results of the eigen values analysis in the Wr and Wi vectors, Ierr should be zero.
        ''             if Ierr = J this means that after 30*n iterations zeros not determined for
        ''             Wr(J) and Wi(J).
        ''   Pre     :
        ''   Post    :
        ''   CTL     : dsign, Min
        ''   REF     : NR, EISPACK, Ch11.6, J. H. Wilkinson ACM 1968
        ''   DATE    : 22-Jan-1994, 02-Mar-2006
        ''   Comment : See "Algebraic Eigenvalue Problem" J. H. Wilkinson publ. Clarendom Press, Oxford 1965
        ''   and "Numerical Recipes in C" as best guide to the procedure Hqr.
        '
        '   The method follows the EISPACK hqr procedure, originally in Fortran.
        '
        Dim l, m As Long
        Dim p, q, r As Double
        Ierr = 0
        Dim i, j As Long
        Dim k As Long = 1
        Dim en As Long = igh
        Dim ll, mi, na, enm2, itn, its, mp2 As Long
        Dim s As Double
        Dim t As Double = 0
        Dim w, x, y, zz, tst1, tst2 As Double
        Dim notlast, twoRoots As Boolean

        ' HQR gives up after 30·N QR steps in total and sets Ierr to the index still unresolved.
        ' Roots above Ierr are already stored.
        itn = 30 * N

        Do While en >= low

            its = 0
            na = en - 1
            enm2 = na - 1
            twoRoots = False

            Do
                ' look for a single small sub-diagonal element
                For ll = low To en
                    l = en + low - ll
                    If l = low Then Exit For
                    s = Math.Abs(h(l - 1, l - 1)) + Math.Abs(h(l, l))
                    If s = 0 Then s = 1
                    tst1 = s
                    tst2 = tst1 + Math.Abs(h(l, l - 1))
                    ' A sub-diagonal entry too small to change the sum of its neighbours splits
                    ' the matrix; l is the top of the active block.
                    If tst2 = tst1 And Math.Abs(h(l, l - 1)) < 1 Then Exit For
                Next

                x = h(en, en)

                If l = en Then Exit Do       ' one root found

                y = h(na, na)
                w = h(en, na) * h(na, en)

                If l = na Then               ' two roots found
                    twoRoots = True
                    Exit Do
                End If

                ' When the step budget runs out, Ierr is set and the roots from en downward stay
                ' unset.
                If itn = 0 Then              ' no convergence
                    Ierr = en
                    Exit Sub
                End If

                ' After 10 and 20 steps on one root a special shift is applied. t keeps the total
                ' shift and is added back to every root found.
                If its = 10 Or its = 20 Then ' exceptional shift

                    t = t + x

                    For i = low To en
                        h(i, i) = h(i, i) - x
                    Next

                    s = Math.Abs(h(en, na)) + Math.Abs(h(na, enm2))
                    x = 0.75 * s
                    y = x
                    w = -0.4375 * s * s

                End If

                its = its + 1
                itn = itn - 1

                ' look for two consecutive small sub-diagonal elements
                For mi = l To enm2
                    m = enm2 + l - mi
                    zz = h(m, m)
                    r = x - zz
                    s = y - zz
                    p = (r * s - w) / h(m + 1, m) + h(m, m + 1)
                    q = h(m + 1, m + 1) - zz - r - s
                    r = h(m + 2, m + 1)
                    s = Math.Abs(p) + Math.Abs(q) + Math.Abs(r)
                    p = p / s : q = q / s : r = r / s
                    If m = l Then Exit For
                    tst1 = Math.Abs(p) * (Math.Abs(h(m - 1, m - 1)) + Math.Abs(zz) + Math.Abs(h(m + 1, m + 1)))
                    tst2 = tst1 + Math.Abs(h(m, m - 1)) * (Math.Abs(q) + Math.Abs(r))
                    If tst2 = tst1 Then Exit For
                Next

                mp2 = m + 2

                For i = mp2 To en
                    h(i, i - 2) = 0
                    If i <> mp2 Then h(i, i - 3) = 0
                Next

                ' double QR step on rows l to en and columns m to en
                For k = m To na
                    notlast = (k <> na)

                    If k <> m Then
                        p = h(k, k - 1) : q = h(k + 1, k - 1)
                        r = 0 : If notlast Then r = h(k + 2, k - 1)
                        x = Math.Abs(p) + Math.Abs(q) + Math.Abs(r)
                        If x = 0 Then Exit For
                        p = p / x : q = q / x : r = r / x
                    End If

                    ' dsign gives the norm the sign of p, so p + s adds two values of the same
                    ' sign.
                    s = dsign(Math.Sqrt(p * p + q * q + r * r), p)

                    If k <> m Then
                        h(k, k - 1) = -s * x
                    ElseIf l <> m Then
                        h(k, k - 1) = -h(k, k - 1)
                    End If

                    p = p + s
                    x = p / s : y = q / s : zz = r / s
                    q = q / p : r = r / p

                    If Not notlast Then
                        For j = k To N
                            p = h(k, j) + q * h(k + 1, j)
                            h(k, j) = h(k, j) - p * x
                            h(k + 1, j) = h(k + 1, j) - p * y
                        Next
                        j = Min(en, k + 3)
                        For i = 1 To j
                            p = x * h(i, k) + y * h(i, k + 1)
                            h(i, k) = h(i, k) - p
                            h(i, k + 1) = h(i, k + 1) - p * q
                        Next

                    Else

                        For j = k To N
                            p = h(k, j) + q * h(k + 1, j) + r * h(k + 2, j)
                            h(k, j) = h(k, j) - p * x
                            h(k + 1, j) = h(k + 1, j) - p * y
                            h(k + 2, j) = h(k + 2, j) - p * zz
                        Next
                        j = Min(en, k + 3)
                        For i = 1 To j
                            p = x * h(i, k) + y * h(i, k + 1) + zz * h(i, k + 2)
                            h(i, k) = h(i, k) - p
                            h(i, k + 1) = h(i, k + 1) - p * q
                            h(i, k + 2) = h(i, k + 2) - p * r
                        Next

                    End If

                Next k

            Loop

            If twoRoots Then
                p = (y - x) / 2
                q = p * p + w
                zz = Math.Sqrt(Math.Abs(q))
                x = x + t
                ' q < 0 gives the complex pair x + p ± i·zz. Otherwise the second real root is
                ' derived from the first through w/zz rather than by subtracting close values.
                If q < 0 Then
                    ' complex pair
                    wr(na) = x + p
                    wr(en) = x + p
                    wi(na) = zz
                    wi(en) = -zz
                Else
                    ' real pair
                    zz = p + dsign(zz, p)
                    wr(na) = x + zz
                    wr(en) = wr(na)
                    If zz <> 0 Then wr(en) = x - w / zz
                    wi(na) = 0
                    wi(en) = 0
                End If
                en = enm2
            Else
                wr(en) = x + t : wi(en) = 0
                en = na
            End If
        Loop

    End Sub

    Public Sub MatrixSort(ByRef A(,) As Double, ByVal Order As Object)
        ''
        ''   Args    : A.
        ''   Returns : Sorted matrix.
        ''   Pre     : N.A.
        ''   Post    : Sorts the rows of A by the first column, A - ascending,
        ''             or D - descending.
        ''   CTL     :
        ''   REF     : NR
        ''   DATE    : 27-FEB-2006
        ''   Comment : Uses an odd-even exchange sort on the rows, hence fail-safe.
        '
        Dim okay As Boolean, lastRow As Long, j As Long, i As Long, t As Object
        Dim lastCol, k1, k2, r2 As Long


        i = LBound(A, 1) + 1
        lastRow = UBound(A, 1)
        j = LBound(A, 2) + 1
        lastCol = UBound(A, 2)
        Do

            okay = False
            ' Odd-even transposition sort on column 1, starting at row 1; row 0 and column 0 are
            ' not touched.
            For k1 = i To lastRow Step 2
                k2 = k1 + 1
                If k2 > lastRow Then Exit For
                If (A(k1, j) > A(k2, j) And Order = "A") Or (A(k1, j) < A(k2, j) And Order = "D") Then

                    For r2 = j To lastCol
                        t = A(k2, r2)
                        A(k2, r2) = A(k1, r2)
                        A(k1, r2) = t

                    Next r2
                    okay = True

                End If

            Next k1

            ' The loop ends only after an even-phase pass with no swap. The odd pass before it has
            ' already put every odd pair in order, so all neighbours are then ordered.
            If i = (LBound(A, 1) + 1) Then
                i = (LBound(A, 1) + 2)
            Else
                i = (LBound(A, 1) + 1)
            End If

        Loop While okay = True Or i <> (LBound(A, 1) + 1)

    End Sub

    Private Function IsMatrix(ByRef A) As Boolean
        ''
        ''   Args    :
        ''   Returns : TRUE of FALSE
        ''   Pre     : N.A.
        ''   Post    : Determines whether the passed array representing a matrix is still a matrix with at 2 least dimensions.
        ''   CTL     :
        ''   REF     : None
        ''   DATE    : 17-Feb-2008
        ''   Comment :
        ''
        '   Return to the calling procedure a TRUE in IsMatrix if A has 2 subscripts
        '   Otherwise return a FALSE in IsMatrix

        On Error GoTo ERR1
        Dim IsM As Boolean = False
        ' A missing second dimension raises an error, which jumps to ERR1 and returns False.
        N = UBound(A, 1)
        N = UBound(A, 2)
        Return True

ERR1:
        Return IsM
    End Function

    Private Function IsVector(ByVal A) As Boolean
        ''
        ''   Args    :
        ''   Returns :
        ''   Pre     : N.A.
        ''   Post    : Determines whether the passed array representing a vector is still a vector with at 1 least dimensions.
        ''   CTL     :
        ''   REF     :
        ''   DATE    : 28-Feb-2008
        ''   Comment :
        Dim IsV As Boolean
        ''
        '   Return to the calling procedure a TRUE in IsVector if A has 1 subscript
        '   Otherwise return a FALSE in IsVector
        On Error GoTo ERR1

        IsV = False
        N = UBound(A, 1)
        IsV = True
        ' A second bound means two or more dimensions, so the result is False. An error here means
        ' one dimension and returns True. A non-array fails the first UBound and returns False.
        N = UBound(A, 2)
        Return False  '  A is not a vector
ERR1:
        Return IsV

    End Function

    Private Sub SWAP0(ByRef x As Double, ByRef y As Double)
        ''
        ''   Args    :
        ''   Returns : No return value, swaps values in x with values in y.
        ''   Pre     : N.A.
        ''   Post    : N.A.
        ''   CTL     : N.A.
        ''   REF     : NR
        ''   DATE    : 27-FEB-2006
        ''   Comment : Recopied from the original Fortran.

        Dim Dummy_Value As Double : Dummy_Value = x : x = y : y = Dummy_Value

    End Sub

    Public Sub Eigen_Inverse_Iteration(ByVal A(,) As Double, ByVal L() As Double, ByRef u(,) As Double, ByVal tol As Double)
        ''
        ''   Args    : A,L,u
        ''   Returns : Eigen values and Eigen Vector Matrix
        ''   Pre     : A(i,j) is an N X N matrix, L(i) is the vector of eigenvalues (found
        ''             from the special QR method of a restricted class of symmetric matrices)
        ''             All the eigenvalues are to be used to calculated by "inverse iteration" the
        ''             corresponding eigenvectors. Largest number of itterations is restricted to 20.
        ''             u(i,p) is the Eigenvector matrix, p is the eigenvalue.
        ''   Post    : Performs inverse iteration algorithm to calculate the eigen vector
        ''             matrix from the machine precise eigen values.
        ''   CTL     : NormalizeVector, GJ2, Normalize_Eigenvector_Sign
        ''   REF     : W. H. Press "Numerical Receipes in C", Ch. 11.7
        ''             Numerical Recipes in C, Cambridge, Univ. press, p. 372, sect. 11.7.
        ''   DATE    : 5-Feb-2006
        ''   Comment : This routine is attributed (NR, page 371) to J. H. Wilkinson
        ''             "The Algebraic Eigenvalue Problem", Clarendon Press, Oxford 1965
        ''
        Dim p, h, c As Long
        Dim Temp_L(), Z(,), ETA As Double
        Dim Count As Long
        Dim Maxvect As Double
        Dim nRows As Long
        Dim Tempval, MaxScal As Double
        Dim Np As Long
        Dim Maxits As Integer = 20
        nRows = UBound(A, 1) : Np = UBound(L)
        ReDim Temp_L(nRows)
        ReDim Z(nRows, 1)
        Dim ZMult(nRows, nRows) As Double
        ' ETA is the square root of tol, e.g. 1e-5 for tol = 1e-10.
        ETA = Math.Exp(0.5 * Math.Log(tol))

        ReDim u(nRows, Np) ' assume vectors normalized to 1 will retain their value at the end of the itteration
        ' do for all x values  - see NR p. 372
        For p = 1 To Np         ' L is the column vector of diagonal eigenvalues
            For h = 1 To nRows
                ' Each start entry lies between 1 and 1.3, so the start has some part along the
                ' wanted eigenvector. Without a Randomize call Rnd yields the same sequence on
                ' every run, so results repeat from run to run.
                Temp_L(h) = 1.0 + 0.3 * Rnd() ' random starting vector
            Next

            Count = 0

            Do
                ' ZMult is rebuilt on every pass because GJ2 reduces it in place.
                For h = 1 To nRows
                    For c = 1 To nRows
                        ZMult(h, c) = A(h, c)
                    Next
                    ' Shifting by L(p)·(1 + ETA) instead of L(p) keeps the system just off
                    ' singular. GJ2 can still solve it, and the solution is dominated by the
                    ' eigenvector of L(p).
                    ZMult(h, h) = ZMult(h, h) - L(p) * (1 + ETA)
                Next h

                NormalizeVector(Temp_L, 0)

                For h = 1 To nRows
                    Z(h, 1) = Temp_L(h)
                Next

                GJ2(ZMult, Z, Nothing, tol, Nothing) : Tempval = 0

                For h = 1 To nRows
                    Tempval = Tempval + (Temp_L(h) * Z(h, 1))
                Next

                MaxScal = 0
                For h = 1 To nRows
                    ' MaxScal is the length of the part of Z not parallel to the current vector.
                    ' Divided by |Tempval| it measures how far the direction still moves.
                    MaxScal = MaxScal + ((Z(h, 1) - (Tempval * Temp_L(h))) ^ 2)
                Next

                MaxScal = Math.Sqrt(MaxScal)
                Maxvect = 0

                ' MaxScal = 0 means Z is parallel to the vector, so Maxvect stays 0 and the loop
                ' ends. Otherwise the loop ends below tol or after 21 passes, since Count must
                ' exceed Maxits.
                If MaxScal <> 0 Then _
                    Maxvect = MaxScal / Math.Abs(Tempval)
                For h = 1 To nRows
                    Temp_L(h) = Z(h, 1)
                Next

                Count = Count + 1
            Loop Until Count > Maxits Or Maxvect <= tol

            NormalizeVector(Temp_L, 0)
            ' See comment in NR after eqn [10], and the
            ' following paragraph, which justifies the use
            ' of the norm in the given sense. In practice
            ' most eigenvectors are calculated from this
            ' routine with 2 to 3 or sometimes 4 iterations (NR).
            For h = 1 To nRows
                u(h, p) = Temp_L(h)
                ' Components below tol are cleared before the signs are set.
                If Math.Abs(u(h, p)) < tol Then u(h, p) = 0


            Next
        Next
        Normalize_Eigenvector_Sign(u, tol)

    End Sub

    Function MCM_2(ByVal A, ByVal b)
        ''
        ''   Least common multiple of A and B

        MCM_2 = A * b / MCD_2(A, b)

    End Function

    Function MCD_2(ByVal A, ByVal b)
        ''
        ''   Args    : A & B - 2 Integers
        ''   Returns : GCD of A and B
        ''   Pre     : N.A.
        ''   Post    : N.A.
        ''   CTL     : N.A.
        ''   REF     : N.A.
        ''   DATE    : 9-Jan-2006
        ''   Comment :
        Dim Ra, Rb, Rc


        Ra = A

        Rb = b

        Do Until Rb = 0
            ' Euclid's steps, with Ra − Rb·Int(Ra/Rb) as the remainder. 12 and 18 give remainders
            ' 12, 6, 0, so the result is 6, and MCM_2 returns 12·18/6 = 36.
            Rc = Ra - Rb * (Int(Ra / Rb))
            Ra = Rb
            Rb = Rc
        Loop

        MCD_2 = Ra

    End Function

    ''' <summary>
    ''' Returns |x| with the sign of y; y = 0 counts as positive.
    ''' </summary>
    Private Function dsign(ByVal x, ByVal y)
        '       Purpose: From NETLIB, FORTRAN copy of ACM algorithm 478.

        If y >= 0 Then dsign = Math.Abs(x) Else dsign = -Math.Abs(x)

    End Function

    ''' <summary>
    ''' On a tie b is returned.
    ''' </summary>
    Private Function Max(ByVal A As Double, ByVal b As Double)

        If A > b Then
            Return A
        Else
            Return b
        End If

    End Function

    Private Function Min(ByVal A, ByVal b)

        If A < b Then
            Return A
        Else
            Return b
        End If

    End Function

    Public Sub NormalizeVector(ByRef v() As Double, ByVal NormType As Integer)
        ''
        ''   Args    :
        ''   Returns :
        ''   Pre     : i) N is a global variable, ii) v(i) has a defined vector,
        ''           : NormType = 0 - 2-norm, = 1 then max-norm.
        ''   Post    :
        ''   CTL     :
        ''   REF     :
        ''   DATE    : 9-Jan-2006
        N = UBound(v)
        Dim norm, I, Start_Row

        Start_Row = LBound(v) + 1

        Select Case NormType
            Case Is = 0
                norm = 0
                For I = Start_Row To N
                    norm = norm + (v(I)) ^ 2
                Next
                norm = Math.Sqrt(norm)
            Case Is = 1
                norm = 0
                For I = Start_Row To N
                    If Math.Abs(v(I)) > norm Then norm = Math.Abs(v(I))
                Next
        End Select

        For I = Start_Row To N
            ' A zero vector gives a zero norm and NaN entries. Index 0 is skipped.
            v(I) = v(I) / norm
        Next

    End Sub

    Sub Normalize_Eigenvector_Sign(ByRef A(,) As Double, Optional ByVal tol As Double = 6.103515625E-05)
        ''
        ''   Args    : A, tol
        ''   Returns : The sign of the elements of the square m-matrix.
        ''   Pre     : A(i,j), tol default value 6.103515625E-05
        ''   Post    : Returns a sign comparison with respect to the first non-zero element encountered.
        ''   CTL     :
        ''   REF     :
        ''   DATE    : 23-Feb-2008
        ''   Comment :
        ''
        '   Assumes absolute value of a_ij are less than 1000*tol. Can be set globally.

        Dim numrow As Integer = UBound(A, 1)
        Dim numcol As Integer = UBound(A, 2)
        Dim lastsign As Double, I As Integer, j As Integer

        ' Nornal eigenvalue analysis will yield the same order of eigenvectors for
        ' different matrices so long as the characteristic polynomial is the same under
        ' perturbation. This is necesary for the safety of this sign check if applied
        ' over a range of posibility - i.e. p level in matrix set in a matrix operation.
        ' in such cases lastsign = 0 normally - see loop below.
        For j = 1 To numcol
            lastsign = 0
            For I = 1 To numrow
                ' The first entry above 1000·tol in a column fixes its sign. When that entry is
                ' negative, it and the later entries above 1000·tol are negated, and smaller
                ' entries keep their sign. With tol = 1e-10 the threshold is 1e-7.
                If Math.Abs(A(I, j)) > 1000 * tol Then
                    If lastsign = 0 Then _
                        lastsign = Math.Sign(A(I, j))
                    If lastsign < 0 Then
                        A(I, j) = -A(I, j)
                    Else
                        Exit For
                    End If
                End If
            Next I
        Next j
    End Sub


End Module
