Imports Xunit

' Grasshopper.Instances (active canvas, component server) is process-wide, as in the host.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
