' The tests share the program's global state and its one UI thread, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
