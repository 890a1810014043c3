' Windows Forms under Mono wants one thread at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
