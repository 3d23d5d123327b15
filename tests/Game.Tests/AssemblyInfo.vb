' The game keeps its state in one module ([Shared]) and one window, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
