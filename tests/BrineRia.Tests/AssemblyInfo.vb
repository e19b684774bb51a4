' WinForms under Mono keeps one UI thread per process, and the tests share My.Settings and the
' stores, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
