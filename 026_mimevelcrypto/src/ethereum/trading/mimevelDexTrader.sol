// SPDX-License-Identifier: UNLICENSED
// Trades the tokens this contract holds along a path of Uniswap-V2-style routers: step i swaps
// tokens[i] for tokens[i + 1] on routers[i]. The owner (the deploying wallet) trades; what is
// recovered goes to the rescue address. The values in double braces are filled in before compiling.
pragma solidity ^0.8.0;

interface IERC20 {
    function balanceOf(address account) external view returns (uint256);
    function approve(address spender, uint256 value) external returns (bool);
    function transfer(address to, uint256 value) external returns (bool);
}

interface IDexRouter {
    function getAmountsOut(uint256 amountIn, address[] calldata path) external view returns (uint256[] memory amounts);
    function swapExactTokensForTokens(uint256 amountIn, uint256 amountOutMin, address[] calldata path, address to, uint256 deadline) external returns (uint256[] memory amounts);
}

contract mimevelDexTrader {
    string public constant contractClass = "mimevelDexTrader";
    uint256 public constant contractVersion = 1;
    string public constant mimevelMandator = "{{mandator}}";

    address public owner;
    address public rescue = {{rescue}};

    modifier onlyOwner() { require(msg.sender == owner, "owner only"); _; }

    constructor() { owner = msg.sender; }

    receive() external payable {}

    function estimateTrade(address[] calldata routers, address[] calldata tokens, uint256 amount) public view returns (uint256) {
        require(tokens.length == routers.length + 1, "path mismatch");
        for (uint256 i = 0; i < routers.length; i++) amount = IDexRouter(routers[i]).getAmountsOut(amount, _pair(tokens, i))[1];
        return amount;
    }

    function targetTrade(address[] calldata routers, address[] calldata tokens, uint256 amount, uint256 amountTarget) external onlyOwner returns (uint256) {
        require(estimateTrade(routers, tokens, amount) >= amountTarget, "target not reached");
        for (uint256 i = 0; i < routers.length; i++) {
            IERC20(tokens[i]).approve(routers[i], amount);
            amount = IDexRouter(routers[i]).swapExactTokensForTokens(amount, 0, _pair(tokens, i), address(this), block.timestamp)[1];
        }
        require(amount >= amountTarget, "target not reached");
        return amount;
    }

    function recoverTokens(address token) external onlyOwner { IERC20(token).transfer(rescue, IERC20(token).balanceOf(address(this))); }

    function recoverEth() external onlyOwner { payable(rescue).transfer(address(this).balance); }

    function _pair(address[] calldata tokens, uint256 i) private pure returns (address[] memory path) {
        path = new address[](2);
        path[0] = tokens[i];
        path[1] = tokens[i + 1];
    }
}
