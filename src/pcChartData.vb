' Collects chart metadata for one portfolio run and writes it to XML beside copies of the price
' files it refers to. For each instrument in a group, it records the trade file and the price
' files a chart needs. The constructor loads the dataset schema and adds the execution row.
' Callers then add analysis rows with addAnalysisRecord and instruments with
' addChartingInstrument, which builds each chartingInstrument and its price records.
' flushTradingChartFilesXML must run last: it trims the instrument array, copies price files
' through createPriceChartFiles, then writes execution.xml and one chart list file per analysis
' row, using PortfolioExecutionChartsDatasetForAanalysis. The shared state is mDataSet plus the
' mInstruments array and its fill count.
Imports pmStruct.pmData
Imports pmError.PexErrorLog
Imports pmDataSetProviders
Imports System.IO

Public Class pcChartData
    ''' <summary>
    ''' chartingInstrument a class to hold info for instrument and it's charting
    ''' </summary>
    Public Class chartingInstrument
        ''' <summary>
        ''' a structure to hold price records for each chart
        ''' </summary>
        Public Structure chartingPriceRecord

            ''' <summary>
            ''' Price ID, used to find the group's source price file when copying and to skip
            ''' duplicates while an instrument's records are built.
            ''' </summary>
            Dim mPriceID As Integer
            Dim mPriceInterval As String

            ''' <summary>
            ''' Set to 1 for the instrument's own series; reference series take the group's
            ''' reference data index instead.
            ''' </summary>
            Dim mDataSeries As Integer
            Dim mDataSeriesType As Integer
            Dim mDataSeriesName As String
            ''' <summary>
            ''' Full path is the destination of the copy in createPriceChartFiles; only the short
            ''' form below is written into the chart XML.
            ''' </summary>
            Dim mPriceFileName As String ' .tlf price bar file with full path
            Dim mPriceFileShortName As String ' .tlf price bar file short with react path
            Dim mDataSeriesExchange As String
        End Structure


        ' Members

        Private mExecutionID As Integer = -1
        Private mAnalysisID As Integer = -1

        Private mSystemGroupID As Integer = -1
        Private mSystemGroupName As String = ""
        Private mInstrumentID As Integer = -1
        Private mSymbol As String = ""
        Private mSymbolDescription As String = ""
        Private mTradeFileName As String = ""
        Private mShortTradeFileName As String = ""
        ''' <summary>
        ''' GUID string assigned in addChartingInstrument; in the exported XML it links a chart row
        ''' to its price rows.
        ''' </summary>
        Private mChartID As String = ""
        Private mTradeCount As Integer = 0

        ''' <summary>
        ''' Nothing for a Date gives Date.MinValue until a real range is assigned.
        ''' </summary>
        Private mPriceStartDate As Date = Nothing
        Private mPriceEndDate As Date = Nothing
        ''' <summary>
        ''' Starts at -1 until the setter first runs; the setter then sizes mChartPrices to exactly
        ''' this many records.
        ''' </summary>
        Private mPriceFilesCount As Integer = -1 ' array of chartingPriceRecord
        Private mChartPrices() As chartingPriceRecord

        ' Properties
        Public Property ExecutionID() As Integer
            Get
                Return mExecutionID
            End Get
            Set(ByVal Value As Integer)
                mExecutionID = Value
            End Set
        End Property

        Public Property AnalysisID() As Integer
            Get
                Return mAnalysisID
            End Get
            Set(ByVal Value As Integer)
                mAnalysisID = Value
            End Set
        End Property

        Public Property SystemGroupID() As Integer
            Get
                Return mSystemGroupID
            End Get
            Set(ByVal Value As Integer)
                mSystemGroupID = Value
            End Set
        End Property
        Public Property SystemGroupName() As String
            Get
                Return mSystemGroupName
            End Get
            Set(ByVal Value As String)
                mSystemGroupName = Value
            End Set
        End Property

        Public Property InstrumentID() As Integer
            Get
                Return mInstrumentID
            End Get
            Set(ByVal Value As Integer)
                mInstrumentID = Value
            End Set
        End Property
        Public Property Symbol() As String
            Get
                Return mSymbol
            End Get
            Set(ByVal Value As String)
                mSymbol = Value
            End Set
        End Property
        Public Property SymbolDescription() As String
            Get
                Return mSymbolDescription
            End Get
            Set(ByVal Value As String)
                mSymbolDescription = Value
            End Set
        End Property
        Public Property TradeFileName() As String
            Get
                Return mTradeFileName
            End Get
            Set(ByVal Value As String)
                mTradeFileName = Value
            End Set
        End Property
        Public Property ChartID() As String
            Get
                Return mChartID
            End Get
            Set(ByVal Value As String)
                mChartID = Value
            End Set
        End Property
        Public Property TradeCount() As Integer
            Get
                Return mTradeCount
            End Get
            Set(ByVal Value As Integer)
                mTradeCount = Value
            End Set
        End Property
        Public Property PriceStartDate() As Date
            Get
                Return mPriceStartDate
            End Get
            Set(ByVal value As Date)
                mPriceStartDate = value
            End Set
        End Property
        Public Property PriceEndDate() As Date
            Get
                Return mPriceEndDate
            End Get
            Set(ByVal value As Date)
                mPriceEndDate = value
            End Set
        End Property
        Public Property PriceFilesCount() As Integer
            Get
                Return mPriceFilesCount
            End Get
            Set(ByVal Value As Integer)
                mPriceFilesCount = Value
                ' The upper bound is Value - 1, so Value elements exist, e.g. 3 gives indices 0 to
                ' 2; Preserve keeps stored records as addChartingInstrument grows the array one at
                ' a time.
                If mChartPrices Is Nothing Then
                    ReDim mChartPrices(Value - 1)
                Else
                    ReDim Preserve mChartPrices(Value - 1)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Returns a copy of the structure, so changing fields on the result leaves the stored
        ''' record unchanged; write changes back through SetChartPrice.
        ''' </summary>
        Public Function ChartPrice(i As Integer) As chartingPriceRecord
            Return mChartPrices(i)
        End Function
        Public Sub SetChartPrice(i As Integer, ByVal Value As chartingPriceRecord)
            mChartPrices(i) = Value
        End Sub

        Public Property ShortTradeFileName() As String
            Get
                Return mShortTradeFileName
            End Get
            Set(ByVal Value As String)
                mShortTradeFileName = Value
            End Set
        End Property


    End Class


    Private mPortfolio As pcPortfolio
    Private mDataSet As DataSet = Nothing
    Private executionFilePath As String = Nothing
    Private analysisFilePath As String = Nothing
    ''' <summary>
    ''' Grown in chunks; only the first mInstrumentsCount slots are filled and the rest stay Nothing
    ''' until flushTradingChartFilesXML trims the array.
    ''' </summary>
    Private mInstruments() As chartingInstrument = Nothing
    Private mInstrumentsCount As Integer = 0
    ''' <summary>
    ''' Each growth step adds this many slots plus one, because ReDim takes an upper bound rather
    ''' than a length.
    ''' </summary>
    Const MAX_INSTR_CHANK As Integer = 100

    Public Sub New(port As pcPortfolio)
        mPortfolio = port
        executionFilePath = getExternalFilesPath()
        getExternalFilesPath(mPortfolio.ExecutionID)

        mDataSet = New DataSet
        ' The schema file sits under the data set provider's base directory; a missing file is
        ' logged and raised as FileNotFoundException with the path in its message.
        Dim dspPath = Path.Combine(pmDataSetProviders.dspDirectoryMapper.Instance().Base, "XML_schema.xml")
        If Not File.Exists(dspPath) Then
            Dim errmsg As String = pmResources.Properties.Resources.ERROR_TRADING_CHARTS_MISSING_SCHEMA & dspPath
            pmError.PexErrorLog.Write(errmsg)
            Throw New FileNotFoundException(errmsg)
        End If

        ' The tables this class reads by name must come from this schema, so a lookup fails if the
        ' schema lacks one of them.
        mDataSet.ReadXmlSchema(dspPath)
        ' Each instance records exactly one execution row, taken from the portfolio passed in.
        addPortfolioRecord()

    End Sub
    Public Sub addPortfolioRecord()

        Dim rw As DataRow = mDataSet.Tables("PortfolioExecution").NewRow()
        rw("ExecutionID") = mPortfolio.ExecutionID
        rw("PortfolioID") = mPortfolio.PortfolioID
        rw("ExecutionName") = mPortfolio.Name
        rw("PortfolioName") = mPortfolio.Name
        rw("InitialCapital") = mPortfolio.InitialCapital
        rw("StartDate") = mPortfolio.BacktestingRange.StartDate
        rw("EndDate") = mPortfolio.BacktestingRange.EndDate
        mDataSet.Tables("PortfolioExecution").Rows.Add(rw)

    End Sub
    Public Sub addAnalysisRecord(analysisID As Integer, analysisName As String)
        Dim rw As DataRow = mDataSet.Tables("PortfolioAnalysis").NewRow()
        rw("ExecutionID") = mPortfolio.ExecutionID
        rw("AnalysisID") = analysisID
        rw("AnalysisName") = analysisName
        ' Chart list file name is the directory prefix plus the analysis ID, e.g. analysis 3 gives
        ' a prefix followed by analys_3.xml; flushTradingChartFilesXML later writes to this name.
        rw("ChartListFile") = getFileDirName(mPortfolio.ExecutionID, analysisID) + "analys_" + analysisID.ToString() + ".xml"
        mDataSet.Tables("PortfolioAnalysis").Rows.Add(rw)

    End Sub
    ''' <summary>
    ''' Full external chart path for an execution and analysis, used for files written to disk.
    ''' </summary>
    Public Function getExternalFilesPath(Optional execid As Integer = -1, Optional analysisID As Integer = -1) As String
        getExternalFilesPath = dspBase.getExternalChartFilesPath(execid, analysisID)
    End Function
    ''' <summary>
    ''' Short directory-name form of the path, used for file names stored inside the XML.
    ''' </summary>
    Public Function getFileDirName(Optional execid As Integer = -1, Optional analysisID As Integer = 1) As String
        getFileDirName = dspBase.getChartFileDirName(execid, analysisID)
    End Function

    ''' <summary>
    ''' Returns the first instrument whose execution and analysis match the portfolio's current ones
    ''' and whose group and instrument match the trade, or Nothing if none does; empty slots are
    ''' skipped.
    ''' </summary>
    Public Function getTradeFileName(t As pcTrades.Trade) As String
        getTradeFileName = Nothing
        For Each instr As chartingInstrument In mInstruments
            If Not IsNothing(instr) Then
                If instr.AnalysisID = mPortfolio.AnalysisID AndAlso instr.ExecutionID = mPortfolio.ExecutionID Then
                    If instr.SystemGroupID = t.GroupIndex Then
                        If instr.InstrumentID = t.InstrumentID Then

                            getTradeFileName = instr.TradeFileName
                            Exit For
                        End If
                    End If
                End If
            End If
        Next
    End Function
    Public Sub deleteExecution(execID As Integer)
        Try
            ' Deletes the execution's chart directory recursively; any failure, such as a missing
            ' directory, is swallowed.
            Directory.Delete(getExternalFilesPath(execID), True)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub flushTradingChartFilesXML()

        ' Trims the array to the filled count so the loops below, which do not check for Nothing,
        ' see only real instruments.
        ReDim Preserve mInstruments(mInstrumentsCount - 1)

        ' Price files are copied before any XML is written.
        createPriceChartFiles()
        ' create sub file of the execution and analysis tables
        Dim ds As New DataSet
        ' Copies are added because a DataTable can belong to only one DataSet and the originals
        ' stay in mDataSet.
        ds.Tables.Add(mDataSet.Tables("PortfolioExecution").Copy)
        ds.Tables.Add(mDataSet.Tables("PortfolioAnalysis").Copy)

        Dim xmlfilename = getExternalFilesPath(mPortfolio.ExecutionID) + "execution.xml"
        ' execution.xml holds the execution row and every analysis row together.
        ds.WriteXml(xmlfilename)

        ' One chart list file per analysis row, named by its ChartListFile column.
        For Each row As DataRow In mDataSet.Tables("PortfolioAnalysis").Rows

            Dim analysisID As Integer = CInt(row("AnalysisID"))
            ds = PortfolioExecutionChartsDatasetForAanalysis(analysisID)

            ' The stored ChartListFile already carries the directory prefix, so it is combined
            ' with the default base path.
            xmlfilename = IO.Path.Combine(getExternalFilesPath(), CStr(row("ChartListFile")))
            ds.WriteXml(xmlfilename)

        Next

    End Sub

    Public Sub createPriceChartFiles()
        Dim priceBar As New pmDataSetProviders.PriceBar
        For Each instr As chartingInstrument In mInstruments
            ' Loops over every price record of every instrument, including the reference series
            ' added after index 0.
            For i As Integer = 0 To instr.PriceFilesCount - 1

                Dim prcID As Integer = instr.ChartPrice(i).mPriceID

                Try
                    ' If the group is not found, the record is skipped with no log entry.
                    Dim grp As pcGroup = mPortfolio.GroupById(CUInt(instr.SystemGroupID))
                    If Not grp Is Nothing Then

                        ' Copies the group's source file for this price ID to the chart location;
                        ' File.Copy without overwrite throws if the target exists.
                        File.Copy(grp.PriceIDPrices(prcID).PriceFileNamePath, instr.ChartPrice(i).mPriceFileName)

                    End If

                Catch ex As Exception

                    ' Any failure is logged and the loop moves to the next record, so one bad file
                    ' does not stop the rest.
                    pmError.PexErrorLog.Write(ex.Message)

                End Try

            Next

        Next
    End Sub

    ''' <summary>
    ''' Builds a two-table DataSet for one analysis: one chart row per instrument and one price row
    ''' per price record, joined by ChartID.
    ''' </summary>
    Public Function PortfolioExecutionChartsDatasetForAanalysis(ByVal analysisID As Integer) As DataSet

        Dim xmlCharts As DataTable
        Dim xmlPrices As DataTable

        ' Clone copies only the schema, giving empty tables not tied to mDataSet so they can be
        ' added to the new DataSet.
        xmlCharts = mDataSet.Tables("PortfolioExecutionCharts").Clone()
        xmlPrices = mDataSet.Tables("ChartPriceFiles").Clone()

        Dim charts As New DataSet()

        ' write charts and prices to tables
        For Each chartInstrum As chartingInstrument In mInstruments

            ' Instruments of other analyses are left out of this file.
            If chartInstrum.AnalysisID <> analysisID Then
                Continue For
            End If

            Dim row As DataRow
            row = xmlCharts.NewRow()
            row("ChartID") = chartInstrum.ChartID
            row("AnalysisID") = chartInstrum.AnalysisID
            row("SystemGroupID") = chartInstrum.SystemGroupID
            row("SystemGroupName") = chartInstrum.SystemGroupName
            row("InstrumentID") = chartInstrum.InstrumentID
            row("Symbol") = chartInstrum.Symbol
            row("SymbolDescription") = chartInstrum.SymbolDescription
            ' The short trade file name is exported, matching the short price file names below.
            row("TradeFileName") = chartInstrum.ShortTradeFileName
            ' ChartFileName is always written empty.
            row("ChartFileName") = ""
            xmlCharts.Rows.Add(row)

            For i As Integer = 0 To chartInstrum.PriceFilesCount - 1
                row = xmlPrices.NewRow()
                row("ChartID") = chartInstrum.ChartID
                row("PriceFileName") = chartInstrum.ChartPrice(i).mPriceFileShortName
                row("PriceID") = chartInstrum.ChartPrice(i).mPriceID
                row("PriceInterval") = chartInstrum.ChartPrice(i).mPriceInterval
                row("DataSeries") = chartInstrum.ChartPrice(i).mDataSeries
                row("DataSeriesType") = chartInstrum.ChartPrice(i).mDataSeriesType
                row("DataSeriesName") = chartInstrum.ChartPrice(i).mDataSeriesName
                row("DataSeriesExchange") = chartInstrum.ChartPrice(i).mDataSeriesExchange
                xmlPrices.Rows.Add(row)
            Next

        Next

        ' The result contains only these two tables; the execution and analysis tables go to
        ' execution.xml instead.
        charts.Tables.Add(xmlCharts)
        charts.Tables.Add(xmlPrices)

        PortfolioExecutionChartsDatasetForAanalysis = charts
    End Function
    ''' <summary>
    ''' Joins name=value pairs with commas, e.g. Len with 10 and Mult with 2 give "Len=10,Mult=2";
    ''' an empty array gives an empty string.
    ''' </summary>
    Private Function buildStrategyParametersString(p() As pmStruct.pmData.ParameterRecord) As String
        Dim s As String = ""
        For i As Integer = 0 To p.Length - 1
            If i > 0 Then
                s &= ","
            End If
            s &= p(i).Name + "=" + p(i).CurVal.ToString()
        Next

        buildStrategyParametersString = s

    End Function

    ''' <summary>
    ''' addChartingInstrument adds a new chartingInstrument to instruments collection
    ''' </summary>
    Public Sub addChartingInstrument(execid As Integer, analysisID As Integer, instrID As Integer, g As pcGroup)

        ' The first allocation has MAX_INSTR_CHANK + 1 slots, i.e. 101.
        If mInstruments Is Nothing Then
            ReDim mInstruments(MAX_INSTR_CHANK)
        End If

        Dim i As Integer
        Dim ci As New chartingInstrument
        ' Execution and analysis IDs come from the portfolio's current values, which
        ' getTradeFileName later matches against.
        ci.AnalysisID = mPortfolio.AnalysisID
        ci.ExecutionID = mPortfolio.ExecutionID
        ci.ChartID = Guid.NewGuid().ToString()
        ci.InstrumentID = instrID
        ci.Symbol = mPortfolio.Instrument(instrID).Symbol
        ci.SymbolDescription = mPortfolio.Instrument(instrID).Description
        ci.PriceEndDate = mPortfolio.BacktestingRange.EndDate
        ci.PriceStartDate = mPortfolio.BacktestingRange.StartDate
        ci.SystemGroupID = g.GroupID
        ci.SystemGroupName = g.Name

        ' Trade file name is the base path plus _T_, the instrument ID and the group ID, e.g.
        ' instrument 7 in group 2 ends in _T_7_2.tlf.
        ci.TradeFileName = getExternalFilesPath(ci.ExecutionID, ci.AnalysisID) & "_T_" & ci.InstrumentID.ToString() & "_" & ci.SystemGroupID.ToString() & ".tlf"
        ci.ShortTradeFileName = getFileDirName(ci.ExecutionID, ci.AnalysisID) & "_T_" & ci.InstrumentID.ToString() & "_" & ci.SystemGroupID.ToString() & ".tlf"

        ' The instrument's own price series always becomes record 0.
        Dim prcRecord As chartingInstrument.chartingPriceRecord
        prcRecord = New chartingInstrument.chartingPriceRecord()
        prcRecord.mDataSeries = 1
        prcRecord.mDataSeriesType = 1
        prcRecord.mDataSeriesName = ci.Symbol
        prcRecord.mDataSeriesExchange = mPortfolio.Instrument(instrID).Exchange

        Dim grpPrice As pcPrice = g.InstrumentPrices(instrID)
        prcRecord.mPriceID = grpPrice.PriceID
        prcRecord.mPriceInterval = g.PriceIntervalString
        prcRecord.mPriceFileName = getExternalFilesPath(ci.ExecutionID, ci.AnalysisID) & grpPrice.FileName
        prcRecord.mPriceFileShortName = getFileDirName(ci.ExecutionID, ci.AnalysisID) & grpPrice.FileName
        ' Setting the count to 1 allocates the record array before the record is stored at index
        ' 0.
        ci.PriceFilesCount = 1
        ci.SetChartPrice(0, prcRecord)

        ' The reference loop does not depend on the strategy index, so later strategies find the
        ' same prices already stored and add nothing.
        For i = 0 To g.StrategyCount - 1
            Dim s = g.Strategy(i)
            Dim cnt As Integer = g.RefInstrumentCount
            ' The count grows by one for each reference price actually added, so a price
            ' already stored is not added again for a later strategy.
            For k As Integer = 0 To cnt - 1
                Dim pp As pcPrice
                ' Price of reference instrument k as seen from this instrument.
                pp = g.RefInstPrices(k, instrID)

                ' Scans every record already attached, including the main one at index 0, and
                ' skips the reference when one has the same price ID.
                Dim alreadyAdded As Boolean = False
                For j As Integer = 0 To ci.PriceFilesCount - 1
                    If ci.ChartPrice(j).mPriceID = pp.PriceID Then
                        alreadyAdded = True
                        Exit For
                    End If
                Next

                If Not alreadyAdded Then
                    prcRecord = New chartingInstrument.chartingPriceRecord()
                    ' Data series number comes from the group's reference index, not from the
                    ' record's position in the array.
                    prcRecord.mDataSeries = g.RefInstDataIndex(k)
                    prcRecord.mDataSeriesType = 1
                    prcRecord.mDataSeriesName = pp.Instrument().Symbol

                    prcRecord.mDataSeriesExchange = pp.Instrument.Exchange
                    ' The stored price ID and file come from the group's own price entry for the
                    ' reference instrument.
                    Dim grpPriceinstr1 As pcPrice = g.InstrumentPrices(pp.InstrumentID)
                    prcRecord.mPriceID = grpPriceinstr1.PriceID

                    prcRecord.mPriceInterval = g.RefInstBarInterval(k, instrID)
                    prcRecord.mPriceFileName = getExternalFilesPath(ci.ExecutionID, ci.AnalysisID) & grpPriceinstr1.FileName
                    prcRecord.mPriceFileShortName = getFileDirName(ci.ExecutionID, ci.AnalysisID) & grpPriceinstr1.FileName
                    ' Raising the count grows the array by one through the setter, and the record
                    ' goes into the new last slot, e.g. count 1 becomes 2 and the record lands at
                    ' index 1.
                    ci.PriceFilesCount += 1
                    ci.SetChartPrice(ci.PriceFilesCount - 1, prcRecord)
                End If

            Next
        Next

        ' Grows only when the array is full, e.g. count 101 with length 101 gives length 202.
        If mInstrumentsCount > mInstruments.Length - 1 Then
            ReDim Preserve mInstruments(mInstruments.Length + MAX_INSTR_CHANK)
        End If

        ' Slots are filled in order, so mInstrumentsCount is also the index of the next free slot.
        mInstruments(mInstrumentsCount) = ci
        mInstrumentsCount += 1

    End Sub

End Class 'pcChartData
