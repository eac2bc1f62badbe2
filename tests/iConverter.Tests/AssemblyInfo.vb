' The settings tests change the program's shared settings, which the other tests read.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
