' The windows of the tests share one X display: the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
