' The test classes share the loaded stub game and the program's global settings (sort method,
' language), so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
