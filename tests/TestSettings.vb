' The client stand-in is one per process, with one company connection: test classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
