// All tests share the program folder, Mono's registry and the WinForms thread: one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
