' The data classes keep Shared caches, so test classes that use the databases must not run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
