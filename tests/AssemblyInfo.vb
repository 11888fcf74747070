' The library keeps Shared state (the backend connection, settings, caches): one test at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
