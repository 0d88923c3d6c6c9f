' The program keeps its state in modules, so the tests run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
