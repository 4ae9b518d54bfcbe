' The program keeps its state in the shared module AppState, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
