' The data layer keeps one database file for the process (dspDatabase.FilePath), so test classes run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
