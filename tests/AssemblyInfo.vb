' The program keeps its files beside itself and its forms are shared, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
