Imports Xunit

' Core keeps its working values in shared module fields, so its tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
