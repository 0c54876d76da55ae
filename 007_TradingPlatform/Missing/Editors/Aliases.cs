// The Fibonacci level editors name their level row FibonacciViewController, which is src/_'s
// 넎.FibonacciViewController (the Ixvevio copy's row 냤.IxvevioFibonacciLevelViewController is built on it).
global using FibonacciViewController = 넎.FibonacciViewController;
