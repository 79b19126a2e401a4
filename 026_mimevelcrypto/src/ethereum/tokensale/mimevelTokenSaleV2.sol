// SPDX-License-Identifier: UNLICENSED
// Token sale of one security token: an ERC-20 token whose holders must be on an allowlist. The
// registrar runs the sale (allowlist, issuing, burning, forced transfers); the issuer holds the
// unsold tokens; the rescue address gets what is left when the contract is killed. The values in
// double braces are filled in before compiling; a line marked with an option such as //V3// is
// compiled only with that option.
pragma solidity ^0.8.0;

interface IAllowlist {
    function isAllowlisted(address account) external view returns (bool);
}

contract mimevelTokenSaleV2 {
    string public constant contractClass = "mimevelTokenSaleMinimalContract";
    uint256 public constant contractVersion = 2;
    string public constant mimevelMandator = "{{mandator}}";

    string public symbol = "{{tokensymbol}}";
    string public name = "{{tokenname}}";
    string public isin = "{{isin}}";
    uint8 public decimals = {{decimals}};
    uint256 public totalSupply;

    address public issuer = {{issuer}};
    address public registrar = {{registrar}};
    address public rescue = {{rescue}};
    bytes32 public terms = {{termshash}};
    uint32 public lockDown = {{lockdowndate}};
    address public allowlistContract = address({{allowlistcontract}});
    bool public paused;

    mapping(address => uint256) public balanceOf;
    mapping(address => mapping(address => uint256)) public allowance;
    mapping(address => uint256) public nonces;
    mapping(address => bool) private allowlisted;

    event Transfer(address indexed _from, address indexed _to, uint256 _value);
    event Approval(address indexed _owner, address indexed _spender, uint256 _value);
    event AddedToAllowlist(address indexed _from);
    event RemovedFromAllowlist(address indexed _from);

    modifier onlyRegistrar() { require(msg.sender == registrar, "registrar only"); _; }
    modifier beforeLockDown() { require(block.timestamp < lockDown, "locked down"); _; }

    constructor() {
        allowlisted[issuer] = true;
        emit AddedToAllowlist(issuer);
        _mint(issuer, {{totalsupply}} * 10 ** 18);
    }

    function usesAllowlistContract() public view returns (bool) { return allowlistContract != address(0); }

    function isAllowlisted(address account) public view returns (bool) {
        if (usesAllowlistContract()) return IAllowlist(allowlistContract).isAllowlisted(account);
        return allowlisted[account];
    }

    function addToAllowlist(address account) external onlyRegistrar { allowlisted[account] = true; emit AddedToAllowlist(account); }
    function removeFromAllowlist(address account) external onlyRegistrar { allowlisted[account] = false; emit RemovedFromAllowlist(account); }

    function transfer(address to, uint256 value) external returns (bool) { _transfer(msg.sender, to, value); return true; }

    function approve(address spender, uint256 value) external returns (bool) {
        allowance[msg.sender][spender] = value;
        emit Approval(msg.sender, spender, value);
        return true;
    }

    function transferFrom(address from, address to, uint256 value) external returns (bool) {
        require(allowance[from][msg.sender] >= value, "allowance too low");
        allowance[from][msg.sender] -= value;
        _transfer(from, to, value);
        return true;
    }

    function mint(uint256 value) external onlyRegistrar { _mint(issuer, value); }
    function burn(uint256 value) external onlyRegistrar { _burn(issuer, value); }
    function pause() external onlyRegistrar { paused = true; }
    function unpause() external onlyRegistrar { paused = false; }

    function transferIssuerTokenBulk(address[] calldata to, uint256[] calldata values) external onlyRegistrar {
        require(to.length == values.length, "length mismatch");
        for (uint256 i = 0; i < to.length; i++) _transfer(issuer, to[i], values[i]);
    }

    function burnFromBulk(address[] calldata from, uint256[] calldata values) external onlyRegistrar {
        require(from.length == values.length, "length mismatch");
        for (uint256 i = 0; i < from.length; i++) _burn(from[i], values[i]);
    }

    function forceTransfer(address from, address to, uint256 value) public onlyRegistrar { _move(from, to, value); }
//V3//    function forceTransferBulk(address[] calldata from, address[] calldata to, uint256[] calldata values) external onlyRegistrar { require(from.length == to.length && to.length == values.length, "length mismatch"); for (uint256 i = 0; i < from.length; i++) _move(from[i], to[i], values[i]); }

    function changeTerms(bytes32 newTerms) external onlyRegistrar beforeLockDown { terms = newTerms; }
    function changeIsin(bytes12 newIsin) external onlyRegistrar beforeLockDown { isin = string(abi.encodePacked(newIsin)); }
    function changeLockDown(uint32 newLockDown) external onlyRegistrar beforeLockDown { lockDown = newLockDown; }
//V2//    function changeWhitelistContract(address newAllowlist) external onlyRegistrar { allowlistContract = newAllowlist; }
    function transferRegistrar(address newRegistrar) external onlyRegistrar { registrar = newRegistrar; }
    function transferIssuer(address newIssuer) external onlyRegistrar { issuer = newIssuer; }
    function transferRescue(address newRescue) external onlyRegistrar { rescue = newRescue; }

    function kill() external onlyRegistrar { selfdestruct(payable(rescue)); }

    function _transfer(address from, address to, uint256 value) private {
        require(!paused, "paused");
        require(isAllowlisted(to), "recipient not allowlisted");
        _move(from, to, value);
    }

    function _move(address from, address to, uint256 value) private {
        require(balanceOf[from] >= value, "balance too low");
        balanceOf[from] -= value;
        balanceOf[to] += value;
        emit Transfer(from, to, value);
    }

    function _mint(address to, uint256 value) private {
        totalSupply += value;
        balanceOf[to] += value;
        emit Transfer(address(0), to, value);
    }

    function _burn(address from, uint256 value) private {
        require(balanceOf[from] >= value, "balance too low");
        balanceOf[from] -= value;
        totalSupply -= value;
        emit Transfer(from, address(0), value);
    }
}
