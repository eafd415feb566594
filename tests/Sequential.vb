' The tests share one X display, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
