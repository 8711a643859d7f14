' The debug-file test turns the registry switch on for the whole process, and every test writes to
' the same log folder, so the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
