' The tests share one X display and one keyboard, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
