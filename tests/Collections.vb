' The forms and the DPS stand-in share one UI thread's state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
