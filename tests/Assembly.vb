' The start's tests capture the console, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
