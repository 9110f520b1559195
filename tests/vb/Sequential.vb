' The windows, the registry and the static state of the parts are shared: the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
