' The parts keep process-wide state (the credential store, report-export counters, the
' application folder), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
