' The tests share one database and one display.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
