/* Stand-in for Windows' Ole32.dll: there is no COM here, so no call is ever rejected and a
   message filter has nothing to do. The build compiles this into libOle32.so beside each
   program, where Mono finds it for "Ole32.dll". */
int CoRegisterMessageFilter(void *newFilter, void **oldFilter)
{
	(void)newFilter;
	if (oldFilter)
		*oldFilter = 0;
	return 0; /* S_OK */
}
